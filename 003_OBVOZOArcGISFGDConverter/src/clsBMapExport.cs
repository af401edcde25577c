/*
 * Converts FGD-style XML inputs into ArcGIS outputs: point, line and polygon feature classes from
 * vector tags, and single-band float rasters from tags whose name starts with DEM. BMapExportMain
 * walks m_memory.InputFile, where each key is a tag and each value is a Hashtable of file paths.
 * It sends each tag either to MakeRasterDataset or to a geometry-specific Export method, chosen by
 * the tag's configured geometry type. Each Export method creates its target with MakeFeatureClass,
 * streams files through the matching MakeShapeFile method, then adds a spatial index if none
 * exists. The outType1Layer flag decides whether a tag's files share one output or get one each,
 * and the pWSF field carries the folder workspace factory from BMapExportMain into
 * MakeRasterDataset. Exceptions are logged to m_memory.Message and reported as false, while a user
 * cancel returns true.
 */
using System;
using System.IO;
using System.Xml;
using System.Reflection;
using System.Collections;
using ESRI.ArcGIS.Catalog;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesRaster;
using System.Text.RegularExpressions;

namespace OBVOZO.ArcGIS.FGDConverter
{
    /// <summary>
    /// Callers assign m_memory, and optionally GeographicCoordinate, and then call BMapExportMain.
    /// ExportCnt and pRFWS are cleared at the start of each BMapExportMain call. pWSF is replaced
    /// whenever a run opens a new folder raster workspace.
    /// </summary>
    public class clsBMapExport
    {
        /// <summary>
        /// Holds the run settings and services read here: InputFile, outType1Layer, OutDataType,
        /// OutPath, OutiName, manager.XMLConfig, Message and TrackCancel. No method here checks it
        /// for null, so it must be set before any call.
        /// </summary>
        public clsMemory m_memory;
        /// <summary>
        /// Compared without regard to case. The text JGD2011 selects the JGD2011 system in
        /// MakeFeatureClass and MakeRasterDataset, and any other text, including this default,
        /// falls back to JGD2000. The same text is searched for inside each file's CRS uuidref to
        /// decide whether to warn about a datum mismatch.
        /// </summary>
        public string GeographicCoordinate = "JGD2000";
        // 出力レイヤ数
        private int ExportCnt;
        // ラスタワークスペース
        private IRasterWorkspace2 pRFWS;
        // ラスタワークスペースファクトリ
        private IWorkspaceFactory pWSF;
        #region "BMapExportMain"
        /// <summary>
        /// BMapExportMain
        /// </summary>
        /// <returns></returns>
        public bool BMapExportMain()
        {
            // This catch handles only errors raised directly in this method, such as a missing
            // XMLConfig entry or a key too short for the prefix Substring. Such an error ends the
            // whole run with false. The Export methods and MakeRasterDataset catch their own
            // errors and only clear Fresult, so the remaining tags still run.
            try
            {
                // Releases the raster workspace factory and workspace opened below when the run
                // leaves this block, whether by return or by exception.
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // 出力レイヤ数をクリア
                    ExportCnt = 0;
                    // 前回実行時のラスタワークスペースをクリア
                    pRFWS = null;
                    // 処理結果
                    bool Fresult = true;
                    // 処理済みのDEMタグ
                    Hashtable hshDoneDem = new Hashtable();
                    // タグの先頭文字列
                    string strPrefix = null;
                    // 複数レイヤの一つに出力
                    if (m_memory.outType1Layer)
                    {
                        // One output per tag. Every file of a tag is merged into a single feature
                        // class named after the tag, and every DEM file of a tag is mosaicked into
                        // one raster named after the tag.
                        foreach (string strInFile in m_memory.InputFile.Keys)
                        {
                            // キャンセルの確認
                            if ((m_memory.TrackCancel != null))
                            {
                                // A cancel stops the run between tags and returns true, so a
                                // cancelled run is not reported as a failure.
                                if (!(m_memory.TrackCancel.Continue()))
                                {
                                    // 処理中断
                                    return true;
                                }
                            }
                            // 処理メッセージ
                            m_memory.Message.AddMessage(Path.GetFileName(strInFile) + " を処理しています");
                            // The prefix is the first three characters, so any tag beginning with
                            // DEM takes the raster branch. A two-character key gets a
                            // two-character prefix, which can never equal DEM. A key of zero or
                            // one character throws in Substring and is caught at the end of this
                            // method.
                            if (strInFile.Length > 2)
                            {
                                strPrefix = strInFile.Substring(0, 3);
                            }
                            else
                            {
                                strPrefix = strInFile.Substring(0, 2);
                            }
                            // DEMはラスタとして出力
                            if (strPrefix == "DEM")
                            {
                                // hshDoneDem records each DEM tag handled in this call, so a tag
                                // is turned into a raster at most once per run.
                                if (!hshDoneDem.ContainsKey(strInFile))
                                {
                                    hshDoneDem.Add(strInFile, strInFile);
                                    // The raster workspace is opened only for the first DEM tag of
                                    // the run. Because pRFWS was nulled at the top, a workspace
                                    // left over from a previous run is never reused.
                                    if (pRFWS == null)
                                    {
                                        // OutDataType 2 means folder output, opened from OutPath
                                        // through a raster workspace factory. pWSF is kept in a
                                        // field because MakeRasterDataset reopens the workspace
                                        // through it. Any other value opens the workspace named by
                                        // OutiName.
                                        if (m_memory.OutDataType == 2)
                                        {
                                            pWSF = new RasterWorkspaceFactoryClass();
                                            comReleaser.ManageLifetime(pWSF);
                                            pRFWS = pWSF.OpenFromFile(m_memory.OutPath, 0) as IRasterWorkspace2;
                                            comReleaser.ManageLifetime(pRFWS);
                                        }
                                        else
                                        {
                                            pRFWS = m_memory.OutiName.Open() as IRasterWorkspace2;
                                            comReleaser.ManageLifetime(pRFWS);
                                        }
                                    }
                                    // pSecType 2 with no single input file makes MakeRasterDataset
                                    // read every file listed for the tag and mosaic them into one
                                    // raster covering their union extent.
                                    if (!(MakeRasterDataset(strInFile, 2, null, GeographicCoordinate)))
                                    {
                                        Fresult = false;
                                    }
                                }
                                // continue skips the geometry switch, so DEM tags are never looked
                                // up as vector tags in XMLConfig.
                                continue;
                            }
                            // データタイプはポイント
                            switch (m_memory.manager.XMLConfig[strInFile].GeometryType)
                            {
                                // A configured type other than point, polyline or polygon matches
                                // no case. Such a tag produces no output and no error, and Fresult
                                // is left unchanged.
                                case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint:
                                    if (!(ExportPointMain_1Layer(strInFile)))
                                    {
                                        Fresult = false;
                                    }
                                    continue;
                                case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline:
                                    if (!(ExportLineMain_1Layer(strInFile)))
                                    {
                                        Fresult = false;
                                    }
                                    continue;
                                case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon:
                                    if (!(ExportPolygonMain_1Layer(strInFile)))
                                    {
                                        Fresult = false;
                                    }
                                    continue;
                            }
                        }
                    }
                    else
                    {
                        // One output per source file. Each file becomes its own feature class, and
                        // each DEM file its own raster. This loop has no cancel check of its own:
                        // the called methods notice a cancel, return true, and each later tag
                        // returns at its first check.
                        foreach (string strInFile in m_memory.InputFile.Keys)
                        {
                            m_memory.Message.AddMessage(Path.GetFileName(strInFile) + " を処理しています");
                            if (strInFile.Length > 2)
                            {
                                strPrefix = strInFile.Substring(0, 3);
                            }
                            else
                            {
                                strPrefix = strInFile.Substring(0, 2);
                            }
                            // DEMはメッシュ毎にラスタとして出力
                            if (strPrefix == "DEM")
                            {
                                // The same lazy opening of the raster workspace as in the
                                // one-layer branch. Unlike that branch, no done-table is kept, so
                                // each DEM key present in InputFile is processed once per
                                // enumeration.
                                if (pRFWS == null)
                                {
                                    if (m_memory.OutDataType == 2)
                                    {
                                        pWSF = new RasterWorkspaceFactoryClass();
                                        comReleaser.ManageLifetime(pWSF);
                                        pRFWS = pWSF.OpenFromFile(m_memory.OutPath, 0) as IRasterWorkspace2;
                                        comReleaser.ManageLifetime(pRFWS);
                                    }
                                    else
                                    {
                                        pRFWS = m_memory.OutiName.Open() as IRasterWorkspace2;
                                        comReleaser.ManageLifetime(pRFWS);
                                    }
                                }
                                // Each file path of the DEM tag is sent separately with pSecType
                                // 1. MakeRasterDataset then reads only that file's header and
                                // writes one raster per mesh, named from the tag plus the mesh
                                // code in the file.
                                Hashtable hshDemFiles = m_memory.InputFile[strInFile] as Hashtable;
                                foreach (string key in hshDemFiles.Keys)
                                {
                                    if (!(MakeRasterDataset(strInFile, 1, hshDemFiles[key].ToString(), GeographicCoordinate)))
                                    {
                                        Fresult = false;
                                    }
                                }
                                continue;
                            }
                            // データタイプはポイント
                            switch (m_memory.manager.XMLConfig[strInFile].GeometryType)
                            {
                                case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint:
                                    if (!(ExportPointMain(strInFile)))
                                    {
                                        Fresult = false;
                                    }
                                    // break and continue behave alike here, because the switch is
                                    // the last statement of the loop body.
                                    break;
                                case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline:
                                    if (!(ExportLineMain(strInFile)))
                                    {
                                        Fresult = false;
                                    }
                                    break;
                                case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon:
                                    if (!(ExportPolygonMain(strInFile)))
                                    {
                                        Fresult = false;
                                    }
                                    break;
                            }
                        }
                    }
                    // False when at least one tag reported failure. Tags after a failed one are
                    // still attempted, so partial output can exist even when false is returned.
                    return Fresult;
                }
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }
        #endregion
        #region "Point処理"
        /// <summary>
        /// Point(単一フィーチャークラス)サブ処理
        /// </summary>
        /// <param name="pTag"></param>
        /// <returns></returns>      
        public bool ExportPointMain_1Layer(string pTag)
        {
            // Builds one point feature class for the whole tag, appends every file's features to
            // it, then indexes the geometry field.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // フィーチャクラスを作成
                    IFeatureClass featureClass;
                    // The class is named after the tag itself, and MakeFeatureClass appends a
                    // numeric suffix if that name is taken. MakeFeatureClass returns null on any
                    // failure, which ends this tag with false before any file is read.
                    featureClass = MakeFeatureClass(pTag, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, pTag, GeographicCoordinate);
                    if (featureClass == null)
                    {
                        return false;
                    }
                    // Registering the class with the releaser frees its COM reference when the
                    // method returns; the data already written stays in the workspace.
                    comReleaser.ManageLifetime(featureClass);

                    // Shapeファイルデータ
                    Hashtable hshInFiles = m_memory.InputFile[pTag] as Hashtable;
                    // All files of the tag are appended to the same class. The return value of
                    // MakeShapeFile_Point is not checked: a file that fails is logged there, and
                    // the loop moves on to the next file.
                    foreach (string key in hshInFiles.Keys)
                    {
                        // キャンセルの確認
                        if ((m_memory.TrackCancel != null))
                        {
                            // A cancel here returns true before the spatial index below is built.
                            if (!(m_memory.TrackCancel.Continue()))
                            {
                                // 処理中断
                                return true;
                            }
                        }

                        // Shapeファイル出力処理
                        MakeShapeFile_Point(hshInFiles[key].ToString(), pTag, featureClass);
                    }

                    // インデックスの作成
                    long fieldIndex = 0;
                    IIndexes indexes = featureClass.Indexes;
                    // The index is added only when FindIndexesByFieldName finds no index on the
                    // field named Shape. A class that already has one, for example because the
                    // workspace created it, skips this block.
                    if ((indexes.FindIndexesByFieldName("Shape").Next() == null))
                    {
                        // The index definition is an IndexClass whose Fields collection holds
                        // exactly one field, the class's geometry field.
                        IIndex pIndex = new IndexClass();
                        comReleaser.ManageLifetime(pIndex);
                        IIndexEdit pIndexEdit = pIndex as IIndexEdit;
                        // The geometry field is looked up by the class's ShapeFieldName rather
                        // than by a fixed position, so the index follows the field wherever the
                        // FieldChecker placed it.
                        fieldIndex = featureClass.FindField(featureClass.ShapeFieldName);
                        var indexFields = new FieldsClass();
                        IField pIField = null;
                        IFieldsEdit pIFieldsEdit = indexFields as IFieldsEdit;
                        // FindField returns an int, so the round trip through long and
                        // Convert.ToInt64 leaves the value unchanged.
                        pIField = featureClass.Fields.get_Field((int)System.Convert.ToInt64(fieldIndex));
                        // FieldCount is set to 1 first, so slot 0 exists when set_Field stores the
                        // geometry field.
                        pIFieldsEdit.FieldCount = 1;
                        pIFieldsEdit.set_Field(0, pIField);
                        pIndexEdit.Fields = indexFields;
                        // AddIndex builds the index on the finished class, after all features of
                        // the tag have been inserted.
                        featureClass.AddIndex(pIndex);
                    }
                    return true;
                }
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }

        /// <summary>
        /// Point(複数フィーチャークラス)サブ処理
        /// </summary>
        /// <param name="pTag"></param>
        /// <returns></returns>
        public bool ExportPointMain(string pTag)
        {
            try
            {
                // Unlike the one-layer form, this method creates a separate class per file. As a
                // result, MakeFeatureClass, the insert and the index step all run once for each
                // file key.
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // Shapeファイルデータ
                    Hashtable hshInFiles = m_memory.InputFile[pTag] as Hashtable;
                    foreach (string key in hshInFiles.Keys)
                    {
                        // キャンセルの確認
                        if ((m_memory.TrackCancel != null))
                        {
                            // A cancel returns true, leaving classes for earlier files complete
                            // and skipping the rest.
                            if (!(m_memory.TrackCancel.Continue()))
                            {
                                // 処理中断
                                return true;
                            }
                        }
                        // 出力名を作成
                        string outName = pTag + "_" + key.Substring(6);
                        // フィーチャクラスを作成
                        IFeatureClass featureClass;
                        // The output name is the tag, an underscore and the key from its seventh
                        // character on. For example, tag Tag1 with key abcdef5339 gives Tag1_5339.
                        // A key shorter than six characters throws in Substring, and the tag ends
                        // with false.
                        featureClass = MakeFeatureClass(pTag, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, outName, GeographicCoordinate);
                        if (featureClass == null)
                        {
                            // Returning here abandons the remaining files of the tag. Classes made
                            // for earlier files keep their content and their indexes.
                            return false;
                        }
                        // Every per-file class stays registered with this one releaser, so all of
                        // them are released together when the loop finishes.
                        comReleaser.ManageLifetime(featureClass);

                        // Shapeファイル出力処理
                        MakeShapeFile_Point(hshInFiles[key].ToString(), pTag, featureClass);

                        // インデックスの作成
                        long fieldIndex = 0;
                        IIndexes indexes = featureClass.Indexes;
                        // The index check runs per class, right after that file's features are
                        // flushed, so each output is indexed before the next file is read.
                        if ((indexes.FindIndexesByFieldName("Shape").Next() == null))
                        {
                            IIndex pIndex = new IndexClass();
                            comReleaser.ManageLifetime(pIndex);
                            IIndexEdit pIndexEdit = pIndex as IIndexEdit;
                            fieldIndex = featureClass.FindField(featureClass.ShapeFieldName);
                            var indexFields = new FieldsClass();
                            IField pIField = null;
                            IFieldsEdit pIFieldsEdit = indexFields as IFieldsEdit;
                            pIField = featureClass.Fields.get_Field((int)System.Convert.ToInt64(fieldIndex));
                            pIFieldsEdit.FieldCount = 1;
                            pIFieldsEdit.set_Field(0, pIField);
                            pIndexEdit.Fields = indexFields;
                            featureClass.AddIndex(pIndex);
                        }
                    }
                    return true;
                }
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }
        #endregion
        #region "Line処理"
        /// <summary>
        /// Line(単一フィーチャークラス)サブ処理
        /// </summary>
        /// <param name="pTag"></param>
        /// <returns></returns>      
        public bool ExportLineMain_1Layer(string pTag)
        {
            // Line counterpart of ExportPointMain_1Layer: one polyline class named after the tag,
            // filled from every file, then indexed.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // フィーチャクラスを作成
                    IFeatureClass featureClass;
                    // The polyline geometry type set here must match the one-part polylines that
                    // MakeShapeFile_Line builds; otherwise the inserts fail inside that method.
                    featureClass = MakeFeatureClass(pTag, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, pTag, GeographicCoordinate);
                    if (featureClass == null)
                    {
                        return false;
                    }
                    comReleaser.ManageLifetime(featureClass);
                    // Shapeファイルデータ
                    Hashtable hshInFiles = m_memory.InputFile[pTag] as Hashtable;
                    // Enumerates the same Hashtable of file paths as the raster and point paths.
                    // Hashtable order is not sorted, so features from different files may land in
                    // any file order.
                    foreach (string key in hshInFiles.Keys)
                    {
                        // キャンセルの確認
                        if ((m_memory.TrackCancel != null))
                        {
                            // A cancel returns true and leaves the class unindexed.
                            if (!(m_memory.TrackCancel.Continue()))
                            {
                                // 処理中断
                                return true;
                            }
                        }

                        // Shapeファイル出力処理
                        MakeShapeFile_Line(hshInFiles[key].ToString(), pTag, featureClass);
                    }

                    // インデックスの作成
                    long fieldIndex = 0;
                    IIndexes indexes = featureClass.Indexes;
                    // Same conditional one-field spatial index as the point exporter, built on
                    // ShapeFieldName after all files are in.
                    if ((indexes.FindIndexesByFieldName("Shape").Next() == null))
                    {
                        IIndex pIndex = new IndexClass();
                        comReleaser.ManageLifetime(pIndex);
                        IIndexEdit pIndexEdit = pIndex as IIndexEdit;
                        fieldIndex = featureClass.FindField(featureClass.ShapeFieldName);
                        var indexFields = new FieldsClass();
                        IField pIField = null;
                        IFieldsEdit pIFieldsEdit = indexFields as IFieldsEdit;
                        pIField = featureClass.Fields.get_Field((int)System.Convert.ToInt64(fieldIndex));
                        pIFieldsEdit.FieldCount = 1;
                        pIFieldsEdit.set_Field(0, pIField);
                        pIndexEdit.Fields = indexFields;
                        featureClass.AddIndex(pIndex);
                    }
                    return true;
                }
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }

        /// <summary>
        /// Line(複数フィーチャークラス)サブ処理
        /// </summary>
        /// <param name="pTag"></param>
        /// <returns></returns>
        public bool ExportLineMain(string pTag)
        {
            // Line counterpart of ExportPointMain: one polyline class per file, each indexed right
            // after its file is written.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // Shapeファイルデータ
                    Hashtable hshInFiles = m_memory.InputFile[pTag] as Hashtable;
                    foreach (string key in hshInFiles.Keys)
                    {
                        // キャンセルの確認
                        if ((m_memory.TrackCancel != null))
                        {
                            // Checked before each file's class is created, so a cancel never
                            // leaves an empty class behind from this loop.
                            if (!(m_memory.TrackCancel.Continue()))
                            {
                                // 処理中断
                                return true;
                            }
                        }
                        // 出力名を作成
                        string outName = pTag + "_" + key.Substring(6);
                        // フィーチャクラスを作成
                        IFeatureClass featureClass;
                        // Named from the tag and the key's tail, as in the point exporter. Hyphens
                        // in that name become underscores inside MakeFeatureClass.
                        featureClass = MakeFeatureClass(pTag, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, outName, GeographicCoordinate);
                        if (featureClass == null)
                        {
                            // A null class ends the tag at once with false; files after this one
                            // are not attempted.
                            return false;
                        }
                        comReleaser.ManageLifetime(featureClass);
                        // Shapeファイル出力処理
                        MakeShapeFile_Line(hshInFiles[key].ToString(), pTag, featureClass);

                        // インデックスの作成
                        long fieldIndex = 0;
                        IIndexes indexes = featureClass.Indexes;
                        // The index is built per file class, so it covers exactly the features of
                        // that one file.
                        if ((indexes.FindIndexesByFieldName("Shape").Next() == null))
                        {
                            IIndex pIndex = new IndexClass();
                            comReleaser.ManageLifetime(pIndex);
                            IIndexEdit pIndexEdit = pIndex as IIndexEdit;
                            fieldIndex = featureClass.FindField(featureClass.ShapeFieldName);
                            var indexFields = new FieldsClass();
                            IField pIField = null;
                            IFieldsEdit pIFieldsEdit = indexFields as IFieldsEdit;
                            pIField = featureClass.Fields.get_Field((int)System.Convert.ToInt64(fieldIndex));
                            pIFieldsEdit.FieldCount = 1;
                            pIFieldsEdit.set_Field(0, pIField);
                            pIndexEdit.Fields = indexFields;
                            featureClass.AddIndex(pIndex);
                        }
                    }
                    return true;
                }
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }
        #endregion
        #region "Polygon処理"
        /// <summary>
        /// Polygon(単一フィーチャクラス)サブ処理
        /// </summary>
        /// <param name="pTag"></param>
        /// <returns></returns>      
        public bool ExportPolygonMain_1Layer(string pTag)
        {
            // Polygon counterpart of ExportPointMain_1Layer: one polygon class for the tag, every
            // file appended, then indexed.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // フィーチャクラスを作成
                    IFeatureClass featureClass;
                    // The class gets polygon geometry. MakeShapeFile_Polygon later assigns this
                    // class's spatial reference to each ring before simplifying it.
                    featureClass = MakeFeatureClass(pTag, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, pTag, GeographicCoordinate);
                    if (featureClass == null)
                    {
                        return false;
                    }
                    comReleaser.ManageLifetime(featureClass);
                    // Shapeファイルデータ
                    Hashtable hshInFiles = m_memory.InputFile[pTag] as Hashtable;
                    // Files are appended in Hashtable enumeration order. All rings share one
                    // class, so ObjectIDs run on across files.
                    foreach (string key in hshInFiles.Keys)
                    {
                        // キャンセルの確認
                        if ((m_memory.TrackCancel != null))
                        {
                            // A cancel returns true without building the index.
                            if (!(m_memory.TrackCancel.Continue()))
                            {
                                // 処理中断
                                return true;
                            }
                        }

                        // Shapeファイル出力処理
                        MakeShapeFile_Polygon(hshInFiles[key].ToString(), pTag, featureClass);
                    }

                    // インデックスの作成
                    long fieldIndex = 0;
                    IIndexes indexes = featureClass.Indexes;
                    // Same conditional spatial index on the geometry field, run once after the
                    // last file.
                    if ((indexes.FindIndexesByFieldName("Shape").Next() == null))
                    {
                        IIndex pIndex = new IndexClass();
                        comReleaser.ManageLifetime(pIndex);
                        IIndexEdit pIndexEdit = pIndex as IIndexEdit;
                        fieldIndex = featureClass.FindField(featureClass.ShapeFieldName);
                        var indexFields = new FieldsClass();
                        IField pIField = null;
                        IFieldsEdit pIFieldsEdit = indexFields as IFieldsEdit;
                        pIField = featureClass.Fields.get_Field((int)System.Convert.ToInt64(fieldIndex));
                        pIFieldsEdit.FieldCount = 1;
                        pIFieldsEdit.set_Field(0, pIField);
                        pIndexEdit.Fields = indexFields;
                        featureClass.AddIndex(pIndex);
                    }
                    return true;
                }
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }

        /// <summary>
        /// Polygon(複数フィーチャクラス)サブ処理
        /// </summary>
        /// <param name="pTag"></param>
        /// <returns></returns>
        public bool ExportPolygonMain(string pTag)
        {
            // Polygon counterpart of ExportPointMain: one polygon class per file key.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // Shapeファイルデータ
                    Hashtable hshInFiles = m_memory.InputFile[pTag] as Hashtable;
                    foreach (string key in hshInFiles.Keys)
                    {
                        // キャンセルの確認
                        if ((m_memory.TrackCancel != null))
                        {
                            // A cancel between files returns true; classes already made are kept.
                            if (!(m_memory.TrackCancel.Continue()))
                            {
                                // 処理中断
                                return true;
                            }
                        }
                        // 出力名を作成
                        string outName = pTag + "_" + key.Substring(6);
                        // フィーチャクラスを作成
                        IFeatureClass featureClass;
                        // The name is the tag plus the key from its seventh character, as in the
                        // other per-file exporters.
                        featureClass = MakeFeatureClass(pTag, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, outName, GeographicCoordinate);
                        if (featureClass == null)
                        {
                            return false;
                        }
                        comReleaser.ManageLifetime(featureClass);
                        // Shapeファイル出力処理
                        MakeShapeFile_Polygon(hshInFiles[key].ToString(), pTag, featureClass);

                        // インデックスの作成
                        long fieldIndex = 0;
                        IIndexes indexes = featureClass.Indexes;
                        // Each per-file polygon class gets its own one-field index on its geometry
                        // field.
                        if ((indexes.FindIndexesByFieldName("Shape").Next() == null))
                        {
                            IIndex pIndex = new IndexClass();
                            comReleaser.ManageLifetime(pIndex);
                            IIndexEdit pIndexEdit = pIndex as IIndexEdit;
                            fieldIndex = featureClass.FindField(featureClass.ShapeFieldName);
                            var indexFields = new FieldsClass();
                            IField pIField = null;
                            IFieldsEdit pIFieldsEdit = indexFields as IFieldsEdit;
                            pIField = featureClass.Fields.get_Field((int)System.Convert.ToInt64(fieldIndex));
                            pIFieldsEdit.FieldCount = 1;
                            pIFieldsEdit.set_Field(0, pIField);
                            pIndexEdit.Fields = indexFields;
                            featureClass.AddIndex(pIndex);
                        }
                    }
                    return true;
                }
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }
        #endregion
        #region "フィーチャークラス作成"
        /// <summary>
        /// フィーチャークラスの作成処理
        /// </summary>
        /// <param name="pTag"></param>
        /// <param name="peType"></param>
        /// <param name="outName"></param>
        /// <param name="geoCoord"></param>
        /// <returns></returns>
        private IFeatureClass MakeFeatureClass(string pTag, ESRI.ArcGIS.Geometry.esriGeometryType peType, string outName, string geoCoord)
        {
            // Builds the schema in a fixed order: OBJECTID, Shape, ID, the common FGDFeature
            // fields, then the tag's own fields. Any exception, such as a missing XMLConfig key or
            // a workspace that fails to open, is logged and null is returned. Every caller treats
            // null as failure.
            try
            {
                // 1. Create feature class fields
                IFields pFields;
                IFieldsEdit pFieldsEdit;

                // データ格納
                pFields = new FieldsClass();
                pFieldsEdit = pFields as IFieldsEdit;

                IField pField;
                IFieldEdit pFieldEdit;

                // OBJECTID
                pField = new FieldClass();
                pFieldEdit = pField as IFieldEdit;
                pFieldEdit.Name_2 = "OBJECTID";
                pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID;
                pFieldsEdit.AddField(pField);

                pField = new FieldClass();
                pFieldEdit = pField as IFieldEdit;

                // Shape
                pFieldEdit.Name_2 = "Shape";
                pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry;

                // Create a new geometry definition for the feature class
                ISpatialReferenceFactory pSpatialReferenceEnv = new ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass();
                var pGeometryDef = new GeometryDefClass();
                IGeometryDefEdit pGeometryDefEdit = pGeometryDef as IGeometryDefEdit;

                // The geometry type passed in decides whether the class stores points, polylines
                // or polygons. The MakeShapeFile method used later must build the same kind of
                // geometry.
                pGeometryDefEdit.GeometryType_2 = peType;
                // Only the text JGD2011, in any letter case, selects the first code. Every other
                // value, including a misspelling, falls back to the JGD2000 code, so no error is
                // raised for an unknown datum name.
                switch (geoCoord.ToUpper())
                {
                    case "JGD2011":
                        // JGD2011
                        pGeometryDefEdit.SpatialReference_2 = pSpatialReferenceEnv.CreateGeographicCoordinateSystem(104020);
                        break;
                    default:
                        // JGD2000
                        pGeometryDefEdit.SpatialReference_2 = pSpatialReferenceEnv.CreateGeographicCoordinateSystem(4612);
                        break;
                }
                // SetDomain limits stored X to 100–200 and Y to 0–90 degrees. The MakeShapeFile
                // methods put the second coordinate token of each position into X, so that token
                // must fall inside 100–200 for the feature to fit the domain.
                pGeometryDefEdit.SpatialReference.SetDomain(100, 200, 0, 90);
                // One spatial grid level of 1/6 unit, which in these degree coordinates is 10
                // minutes of arc.
                pGeometryDefEdit.GridCount_2 = 1;
                pGeometryDefEdit.set_GridSize(0, 1.0 / 6);
                // The geometry definition is attached before the field is added, so Shape enters
                // the collection second, with its type, datum and domain already set.
                pFieldEdit.GeometryDef_2 = pGeometryDef;
                pFieldsEdit.AddField(pField);

                // id
                pField = new FieldClass();
                pFieldEdit = pField as IFieldEdit;
                // ID keeps the element's id attribute as text of up to 20 characters. The writers
                // fill it by looking up the name id.
                pFieldEdit.Name_2 = "ID";
                pFieldEdit.AliasName_2 = "ID";
                pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString;
                pFieldEdit.Length_2 = 20;
                pFieldsEdit.AddField(pField);

                // 共通項目属性項目追加
                long lngCount = m_memory.manager.XMLConfig["FGDFeature"].Fields.Count;
                long Cnt2;
                for (Cnt2 = 0; Cnt2 < lngCount; Cnt2++)
                {
                    pField = new FieldClass();
                    pFieldEdit = pField as IFieldEdit;
                    pFieldEdit.AliasName_2 = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)Cnt2].FieldName;
                    string strFieldName = "";
                    strFieldName = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)Cnt2].TagName.ToUpper();
                    // A tag named FID, in any case, is stored as TFID. The writers apply the same
                    // rename when they look fields up, so both places must keep the same rule.
                    if (strFieldName == "FID")
                    {
                        strFieldName = "TFID";
                    }
                    pFieldEdit.Name_2 = strFieldName;
                    // Only string, double and integer configuration types set a type here. For any
                    // other type, the field keeps whatever type a new FieldClass starts with and
                    // gets no length or precision.
                    switch (m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)Cnt2].Type)
                    {
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString:
                            pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString;
                            // For strings, Length is the character width. For doubles, the same
                            // Length becomes precision and Scale the digits after the point:
                            // Length 10 and Scale 3 allow values like 1234567.890.
                            pFieldEdit.Length_2 = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)Cnt2].Length;
                            break;
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble:
                            pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble;
                            pFieldEdit.Precision_2 = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)Cnt2].Length;
                            pFieldEdit.Scale_2 = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)Cnt2].Scale;
                            break;
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger:
                            pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger;
                            // Integers take Length as precision only; no scale is set.
                            pFieldEdit.Precision_2 = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)Cnt2].Length;
                            break;
                    }
                    pFieldsEdit.AddField(pField);

                }

                // 指定タグ属性項目追加
                lngCount = m_memory.manager.XMLConfig[pTag].Fields.Count;
                for (long Cnt = 0; Cnt < lngCount; Cnt++)
                {
                    pField = new FieldClass();
                    pFieldEdit = pField as IFieldEdit;
                    string strFieldName = "";
                    strFieldName = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName.ToUpper();
                    if (strFieldName == "FID")
                    {
                        strFieldName = "TFID";
                    }
                    pFieldEdit.Name_2 = strFieldName;
                    pFieldEdit.AliasName_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].FieldName;
                    switch (m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Type)
                    {
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString:
                            pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString;
                            pFieldEdit.Length_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Length;
                            break;
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble:
                            pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble;
                            pFieldEdit.Precision_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Length;
                            pFieldEdit.Scale_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Scale;
                            break;
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger:
                            pFieldEdit.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger;
                            pFieldEdit.Precision_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Length;
                            break;
                    }
                    pFieldsEdit.AddField(pField);
                }

                // 2. Create feature class
                IFeatureWorkspace pWorkspace;

                // フィーチャーワークスペース
                pWorkspace = m_memory.OutiName.Open() as IFeatureWorkspace;

                // フィールドのバリデートを行う
                IFieldChecker pFieldChecker = new ESRI.ArcGIS.Geodatabase.FieldCheckerClass();
                pFieldChecker.InputWorkspace = pWorkspace as IWorkspace;
                pFieldChecker.ValidateWorkspace = pWorkspace as IWorkspace;
                IFields pNewFields;
                IEnumFieldError pEnumFieldError;
                // The FieldChecker checks the built fields against the target workspace's rules
                // and returns a corrected copy in pNewFields, which is what the class is created
                // with. pEnumFieldError is not read, and the writers still look fields up by the
                // names built above.
                pFieldChecker.Validate(pFields, out pEnumFieldError, out pNewFields);

                // Propertyset作成
                ESRI.ArcGIS.esriSystem.UID pclsid;
                // The UID is handed to CreateFeatureClass as the class id for geodatabase outputs.
                pclsid = new ESRI.ArcGIS.esriSystem.UIDClass();

                // フィーチャクラスのCLSID
                pclsid.Value = "{52353152-891A-11D0-BEC6-00805F7C4268}";

                // ファイルシステムワークスペース（シェープファイル）の場合
                if ((pWorkspace as IWorkspace).Type == ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace)
                {
                    // For a file-system workspace, such as a shapefile folder, null is passed
                    // instead of the UID.
                    pclsid = null;
                }

                // セーフネーム変換
                outName = outName.Replace("-", "_");

                // 出力ターゲット名称のチェック
                string checkedName;
                // CheckExist1 returns the name unchanged when no class of that name can be opened,
                // and otherwise returns the first free name_N. The message below appears only when
                // a suffix was added.
                checkedName = CheckExist1(pWorkspace, outName);
                if (checkedName != outName)
                {
                    m_memory.Message.AddMessage("出力名 " + outName + " が既に存在する為 " + outName + " より " + checkedName + " に変更します");
                }

                // フィーチャクラスを作成
                IFeatureClass pFeatureClass;
                // Created with the validated fields, as a simple feature type with Shape as the
                // geometry field and an empty configuration keyword.
                pFeatureClass = pWorkspace.CreateFeatureClass(checkedName, pNewFields, pclsid, null, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "Shape", "");

                // 別名を設定
                IClassSchemaEdit classSchemaEdit = pFeatureClass as IClassSchemaEdit;
                // Workspaces whose classes do not offer IClassSchemaEdit skip the alias without
                // error. Otherwise the class alias becomes the tag's configured AliasName.
                if ((classSchemaEdit != null))
                {
                    classSchemaEdit.AlterAliasName(m_memory.manager.XMLConfig[pTag].AliasName);
                }

                return pFeatureClass;
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return null;
            }
        }
        #endregion
        #region "DEM処理"
        /// <summary>
        /// MakeRasterDataset
        /// </summary>
        /// <param name="pTag">タグ名</param>
        /// <param name="pSecType">処理タイプ</param>
        /// <param name="InFile">入力ファイル</param>
        /// <param name="geoCoord">測地系</param>
        /// <returns></returns>
        private bool MakeRasterDataset(string pTag, int pSecType, string InFile, string geoCoord)
        {
            // Builds one float raster from DEM XML in two passes. The first pass reads each file's
            // first 20000 characters with regular expressions to learn bounds and grid size. The
            // second parses each file in full through MakePixelData and writes its values at the
            // mesh's offset. pSecType 1 handles only InFile; pSecType 2 handles every file listed
            // for pTag and mosaics them.
            try
            {
                // Declared outside the releaser block, so the dataset can be reopened by name
                // after the write objects have been released.
                ESRI.ArcGIS.esriSystem.IName pName = null;

                using (ComReleaser comReleaser = new ComReleaser())
                {
                    IPoint pPoint = new PointClass();
                    comReleaser.ManageLifetime(pPoint);

                    double cellSizeX = 0.0;
                    double cellSizeY = 0.0;
                    int bandCount = 1;
                    // The Hashtable for the tag is read even in single-file mode, where it only
                    // sizes the two origin arrays.
                    Hashtable hshInFile = m_memory.InputFile[pTag] as Hashtable;
                    // Sentinels outside any degree value, so the first bounds read always replace
                    // them. After the first pass they hold the union extent, in degrees, of all
                    // files read.
                    double xMaxNode = -999.0;
                    double yMaxNode = -999.0;
                    double xMinNode = 999.0;
                    double yMinNode = 999.0;
                    double xMax = 0.0;
                    double yMax = 0.0;
                    double xNext = 0.0;
                    double yNext = 0.0;
                    double rasterXMin = 0.0;
                    string strRasterName = "";
                    int rasterWidth = 0;
                    int rasterHeight = 0;

                    // Per-file origins: meshXMinNode holds each file's west bound and meshYMinNode
                    // its north bound. The second pass enumerates the same Hashtable in the same
                    // order, so index i in both passes refers to the same file.
                    double[] meshXMinNode = new double[hshInFile.Count];
                    double[] meshYMinNode = new double[hshInFile.Count];
                    int iMeshPoint = 0;

                    if ((pSecType == 1))
                    {
                        // 入力ファイル名
                        string oldFile = InFile;
                        // Decodes the file as Shift_JIS. Only the first 20000 characters are
                        // examined, so the header elements must lie within that span.
                        using (StreamReader sr = new StreamReader(oldFile, System.Text.Encoding.GetEncoding("Shift_JIS")))
                        {
                            char[] buf = new char[20000];
                            sr.ReadBlock(buf, 0, 20000);
                            string header = new string(buf);
                            Match rslt = null;
                            rslt = Regex.Match(header, @"<mesh>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                            // The mesh code becomes part of the raster name. A missing mesh
                            // element leaves it as an empty string without error.
                            strRasterName = rslt.Groups[1].Value;
                            rslt = Regex.Match(header, @"westBoundLongitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                            // A missing bound element leaves the group empty, so double.Parse
                            // throws and the outer catch ends the method with false.
                            double dXMin = double.Parse(rslt.Groups[1].Value);
                            rslt = Regex.Match(header, @"eastBoundLongitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                            double dXMax = double.Parse(rslt.Groups[1].Value);
                            rslt = Regex.Match(header, @"southBoundLatitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                            double dYMin = double.Parse(rslt.Groups[1].Value);
                            rslt = Regex.Match(header, @"northBoundLatitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                            double dYMax = double.Parse(rslt.Groups[1].Value);
                            // Single-file mode stores only index 0; the second pass reads that
                            // same slot.
                            meshXMinNode[iMeshPoint] = dXMin;
                            meshYMinNode[iMeshPoint] = dYMax;
                            iMeshPoint += 1;
                            // Each bound is tested against both the running minimum and the
                            // running maximum, so the extent comes out right even if a file lists
                            // west greater than east.
                            if ((xMaxNode < dXMin))
                            {
                                xMaxNode = dXMin;
                            }

                            if ((xMinNode > dXMin))
                            {
                                xMinNode = dXMin;
                            }
                            if ((xMaxNode < dXMax))
                            {
                                xMaxNode = dXMax;
                            }

                            if ((xMinNode > dXMax))
                            {
                                xMinNode = dXMax;
                            }
                            if ((yMaxNode < dYMin))
                            {
                                yMaxNode = dYMin;
                            }

                            if ((yMinNode > dYMin))
                            {
                                yMinNode = dYMin;
                            }
                            if ((yMaxNode < dYMax))
                            {
                                yMaxNode = dYMax;
                            }

                            if ((yMinNode > dYMax))
                            {
                                yMinNode = dYMax;
                            }
                            // Grid and cell size come from the first file only, because cellSizeY
                            // is no longer zero afterwards. Later files are assumed to share that
                            // grid.
                            if ((cellSizeY == 0))
                            {
                                // Because .+ is greedy under Singleline, the captured text is the
                                // last coordValues element after any high> in the buffer. The two
                                // numbers are the highest column and row index, so adding 1 gives
                                // counts: 1124 749 gives a 1125 by 750 grid.
                                rslt = Regex.Match(header, @"high>.+<jps:coordValues>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                                string[] sw = rslt.Groups[1].Value.Split(" ".ToCharArray());
                                rasterWidth = int.Parse(sw[0]) + 1;
                                rasterHeight = int.Parse(sw[1]) + 1;
                                // Cell size is worked out in thousandths of an arc second (degrees
                                // × 3600 × 1000), truncated to int, then divided back to degrees.
                                // Example: west 139.0 and east 139.5 give 500400000 and 502200000,
                                // a span of 1800000. Over 1125 columns that is 1600, or
                                // 1600/3600000 ≈ 0.000444 degrees.
                                xNext = (int)(dXMax * 3600 * 1000);
                                xMax = (int)(dXMin * 3600 * 1000);
                                yNext = (int)(dYMax * 3600 * 1000);
                                yMax = (int)(dYMin * 3600 * 1000);
                                cellSizeX = (xNext - xMax) / rasterWidth;
                                cellSizeX = cellSizeX / (3600 * 1000);
                                cellSizeY = (yNext - yMax) / rasterHeight;
                                cellSizeY = cellSizeY / (3600 * 1000);
                            }
                            sr.Close();
                        }
                    }
                    else
                    {
                        // 内部情報の取得
                        foreach (string strFile in hshInFile.Keys)
                        {
                            // キャンセルの確認
                            if ((m_memory.TrackCancel != null))
                            {
                                if (!(m_memory.TrackCancel.Continue()))
                                {
                                    // 処理中断
                                    return true;
                                }
                            }
                            // 入力ファイル名
                            string oldFile = hshInFile[strFile].ToString();
                            // Each file is opened twice in all: here for its header, and later in
                            // full by MakePixelData.
                            using (StreamReader sr = new StreamReader(oldFile, System.Text.Encoding.GetEncoding("Shift_JIS")))
                            {
                                char[] buf = new char[20000];
                                sr.ReadBlock(buf, 0, 20000);
                                string header = new string(buf);
                                Match rslt = null;
                                rslt = Regex.Match(header, @"westBoundLongitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                                double dXMin = double.Parse(rslt.Groups[1].Value);
                                rslt = Regex.Match(header, @"eastBoundLongitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                                double dXMax = double.Parse(rslt.Groups[1].Value);
                                rslt = Regex.Match(header, @"southBoundLatitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                                double dYMin = double.Parse(rslt.Groups[1].Value);
                                rslt = Regex.Match(header, @"northBoundLatitude>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                                double dYMax = double.Parse(rslt.Groups[1].Value);
                                meshXMinNode[iMeshPoint] = dXMin;
                                meshYMinNode[iMeshPoint] = dYMax;
                                iMeshPoint += 1;
                                if ((xMaxNode < dXMin))
                                {
                                    xMaxNode = dXMin;
                                }

                                if ((xMinNode > dXMin))
                                {
                                    xMinNode = dXMin;
                                }
                                if ((xMaxNode < dXMax))
                                {
                                    xMaxNode = dXMax;
                                }

                                if ((xMinNode > dXMax))
                                {
                                    xMinNode = dXMax;
                                }
                                if ((yMaxNode < dYMin))
                                {
                                    yMaxNode = dYMin;
                                }

                                if ((yMinNode > dYMin))
                                {
                                    yMinNode = dYMin;
                                }
                                if ((yMaxNode < dYMax))
                                {
                                    yMaxNode = dYMax;
                                }

                                if ((yMinNode > dYMax))
                                {
                                    yMinNode = dYMax;
                                }
                                if ((cellSizeY == 0))
                                {
                                    rslt = Regex.Match(header, @"high>.+<jps:coordValues>([^<]*)</", (RegexOptions.IgnoreCase | RegexOptions.Singleline));
                                    string[] sw = rslt.Groups[1].Value.Split(" ".ToCharArray());
                                    rasterWidth = int.Parse(sw[0]) + 1;
                                    rasterHeight = int.Parse(sw[1]) + 1;
                                    xNext = (int)(dXMax * 3600 * 1000);
                                    xMax = (int)(dXMin * 3600 * 1000);
                                    yNext = (int)(dYMax * 3600 * 1000);
                                    yMax = (int)(dYMin * 3600 * 1000);
                                    cellSizeX = (xNext - xMax) / rasterWidth;
                                    cellSizeX = cellSizeX / (3600 * 1000);
                                    cellSizeY = (yNext - yMax) / rasterHeight;
                                    cellSizeY = cellSizeY / (3600 * 1000);
                                }
                                sr.Close();
                            }
                        }
                    }

                    // The lower-left corner of the union extent becomes the raster origin passed
                    // to the IMAGINE creation calls.
                    pPoint.X = xMinNode;
                    pPoint.Y = yMinNode;
                    int nWidth = 0;
                    int nHeight = 0;
                    // Extent and cell size are rounded in thousandths of an arc second so that
                    // width and height come out whole. From here on, xMax holds the raster's west
                    // edge and yNext its north edge in those units; both are reused for each
                    // mesh's pixel offset below.
                    xNext = ToHalfAdjust(xMaxNode * 3600 * 1000, 0);
                    xMax = ToHalfAdjust(xMinNode * 3600 * 1000, 0);
                    yNext = ToHalfAdjust(yMaxNode * 3600 * 1000, 0);
                    yMax = ToHalfAdjust(yMinNode * 3600 * 1000, 0);
                    rasterXMin = ToHalfAdjust(cellSizeX * 3600 * 1000, 0);
                    double rasterYMin = ToHalfAdjust(cellSizeY * 3600 * 1000, 0);
                    // Continuing the example: (502200000 − 500400000) / 1600 = 1125 columns. Two
                    // such meshes side by side would give 3600000 / 1600 = 2250.
                    nWidth = (int)ToHalfAdjust((xNext - xMax) / rasterXMin, 0);
                    nHeight = (int)ToHalfAdjust((yNext - yMax) / rasterYMin, 0);

                    //--- 座標系設定
                    ISpatialReferenceFactory SpatialReferenceEnv = new ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass();
                    comReleaser.ManageLifetime(SpatialReferenceEnv);
                    IGeographicCoordinateSystem pCoordinateSystem = null;
                    // The same JGD2011-or-default rule as MakeFeatureClass, here giving the
                    // raster's geographic coordinate system.
                    switch (geoCoord.ToUpper())
                    {
                        case "JGD2011":
                            // JGD2011
                            pCoordinateSystem = SpatialReferenceEnv.CreateGeographicCoordinateSystem(104020);
                            break;
                        default:
                            // JGD2000
                            pCoordinateSystem = SpatialReferenceEnv.CreateGeographicCoordinateSystem(4612);
                            break;
                    }
                    comReleaser.ManageLifetime(pCoordinateSystem);
                    var pSpatialReference = pCoordinateSystem as ESRI.ArcGIS.Geometry.ISpatialReference;
                    //---

                    bandCount = 1;
                    IRaster pRaster = null;
                    IRasterDataset m_pRasterDataset = null;

                    // ワークスペースファクトリ
                    IRasterWorkspace2 pRasterWorkspace;
                    if ((m_memory.OutDataType == 2))
                    {
                        // For folder output the workspace is reopened through pWSF. BMapExportMain
                        // creates pWSF before its first DEM call when OutDataType is 2, so this
                        // method relies on that call order.
                        pRasterWorkspace = pWSF.OpenFromFile(m_memory.OutPath, 0) as IRasterWorkspace2;
                    }
                    else
                    {
                        pRasterWorkspace = m_memory.OutiName.Open() as IRasterWorkspace2;
                    }
                    comReleaser.ManageLifetime(pRasterWorkspace);

                    // メッシュ単位で出力する場合
                    if ((pSecType == 1))
                    {
                        // Three output forms. OutDataType 2 writes an IMAGINE .img file into the
                        // folder workspace. OutDataType 1 creates a raster dataset through
                        // IRasterWorkspaceEx in the OutiName workspace. Any other value creates an
                        // IMAGINE-format dataset, without the .img suffix, in the OutiName
                        // workspace.
                        if ((m_memory.OutDataType == 2))
                        {
                            // 出力先ラスタ名の安全な名前を作成
                            string outName = CheckExist2(pRasterWorkspace, pTag + strRasterName + ".img");
                            // 1. Create a new Raster Dataset
                            m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);
                            // Release the Raster dataset at the end.
                            comReleaser.ManageLifetime(m_pRasterDataset);
                            // 2. Get the band collection frm the raster dataset
                            IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

                            // ノーデータ値をセット
                            IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
                            IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
                            // -9999 is the value MakePixelData leaves in cells it does not fill,
                            // so those cells read as NoData.
                            pIRasterProps.NoDataValue = -9999;

                            IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
                            //3.Create an empty raster from the raster dataset
                            pRaster = pRasterDataset2.CreateFullRaster();
                        }
                        else if ((m_memory.OutDataType == 1))
                        {
                            // 出力先ラスタ名の安全な名前を作成
                            string outName = CheckExist2(pRasterWorkspace, pTag + strRasterName);

                            IRasterStorageDef pRasterStorageDef = (IRasterStorageDef)new RasterStorageDefClass();
                            comReleaser.ManageLifetime(pRasterStorageDef);
                            // Pyramid level 0 with LZ77 compression for the stored raster;
                            // pyramids are built once, after all writes, at the end of this
                            // method.
                            pRasterStorageDef.PyramidLevel = 0;
                            pRasterStorageDef.CompressionType = esriRasterCompressionType.esriRasterCompressionLZ77;
                            var pRasterDef = new RasterDefClass();
                            pRasterDef.Description = "rasterdataset";
                            pRasterDef.SpatialReference = pSpatialReference;
                            comReleaser.ManageLifetime(pRasterDef);
                            var pGeometryDefClass = new GeometryDefClass();
                            IGeometryDef pGeometryDef = pGeometryDefClass;
                            comReleaser.ManageLifetime(pGeometryDef);
                            IGeometryDefEdit pGeometryDefEdit = pGeometryDefClass as IGeometryDefEdit;
                            // This geometry definition describes the raster's polygon footprint,
                            // with its own grid size and the same coordinate system.
                            pGeometryDefEdit.GeometryType_2 = esriGeometryType.esriGeometryPolygon;
                            pGeometryDefEdit.AvgNumPoints_2 = 4;
                            pGeometryDefEdit.GridCount_2 = 1;
                            pGeometryDefEdit.set_GridSize(0, 1000);
                            pGeometryDefEdit.SpatialReference_2 = pSpatialReference;
                            var pRasterWS = m_memory.OutiName.Open() as IRasterWorkspaceEx;
                            // This form is created without a size or origin, so the full raster's
                            // extent, width, height, pixel type and NoData value are set
                            // explicitly below from the union extent.
                            m_pRasterDataset = pRasterWS.CreateRasterDataset(outName, bandCount, rstPixelType.PT_FLOAT, pRasterStorageDef, "DEFAULTS", pRasterDef, pGeometryDef);
                            comReleaser.ManageLifetime(m_pRasterDataset);
                            IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
                            pRaster = pRasterDataset2.CreateFullRaster();
                            comReleaser.ManageLifetime(pRaster);
                            pRaster.ResampleMethod = rstResamplingTypes.RSP_BilinearInterpolation;
                            IRasterProps pRasterProps = (IRasterProps)pRaster;
                            pRasterProps.NoDataValue = -9999f;
                            IEnvelope pEnvelope;
                            pEnvelope = new EnvelopeClass();
                            // The envelope uses the union bounds in degrees, which for a single
                            // mesh are just that file's bounds.
                            pEnvelope.PutCoords(xMinNode, yMinNode, xMaxNode, yMaxNode);
                            pRasterProps.Extent = pEnvelope;
                            pRasterProps.Height = nHeight;
                            pRasterProps.Width = nWidth;
                            pRasterProps.SpatialReference = pSpatialReference;
                            pRasterProps.PixelType = rstPixelType.PT_FLOAT;
                        }
                        else
                        {
                            // 出力先ラスタ名の安全な名前を作成
                            string outName = CheckExist2(pRasterWorkspace, pTag + strRasterName);
                            // 1. Create a new Raster Dataset
                            m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);

                            // Release the Raster dataset at the end.
                            comReleaser.ManageLifetime(m_pRasterDataset);

                            // 2. Get the band collection frm the raster dataset
                            IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

                            // ノーデータ値をセット
                            IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
                            IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
                            pIRasterProps.NoDataValue = -9999;

                            IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
                            //3.Create an empty raster from the raster dataset
                            pRaster = pRasterDataset2.CreateFullRaster();
                        }
                    }
                    else
                    {
                        // Imgファイルの場合
                        if ((m_memory.OutDataType == 2))
                        {
                            // 出力先ラスタ名の安全な名前を作成
                            string outName = CheckExist2(pRasterWorkspace, pTag + ".img");
                            // 1. Create a new Raster Dataset
                            m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);
                            // Release the Raster dataset at the end.
                            comReleaser.ManageLifetime(m_pRasterDataset);
                            // 2. Get the band collection frm the raster dataset
                            IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

                            // ノーデータ値をセット
                            IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
                            IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
                            pIRasterProps.NoDataValue = -9999;

                            IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
                            //3.Create an empty raster from the raster dataset
                            pRaster = pRasterDataset2.CreateFullRaster();
                        }
                        else if ((m_memory.OutDataType == 1))
                        {
                            // 出力先ラスタ名の安全な名前を作成
                            string outName = CheckExist2(pRasterWorkspace, pTag);
                            // 1. Create a new Raster Dataset
                            IRasterStorageDef pRasterStorageDef = (IRasterStorageDef)new RasterStorageDefClass();
                            comReleaser.ManageLifetime(pRasterStorageDef);
                            pRasterStorageDef.PyramidLevel = 0;
                            pRasterStorageDef.CompressionType = esriRasterCompressionType.esriRasterCompressionLZ77;
                            var pRasterDef = new RasterDefClass();
                            pRasterDef.Description = "rasterdataset";
                            pRasterDef.SpatialReference = pSpatialReference;
                            comReleaser.ManageLifetime(pRasterDef);
                            var pGeometryDefClass = new GeometryDefClass();
                            IGeometryDef pGeometryDef = pGeometryDefClass;
                            comReleaser.ManageLifetime(pGeometryDef);
                            IGeometryDefEdit pGeometryDefEdit = pGeometryDefClass as IGeometryDefEdit;
                            pGeometryDefEdit.GeometryType_2 = esriGeometryType.esriGeometryPolygon;
                            pGeometryDefEdit.AvgNumPoints_2 = 4;
                            pGeometryDefEdit.GridCount_2 = 1;
                            pGeometryDefEdit.set_GridSize(0, 1000);
                            pGeometryDefEdit.SpatialReference_2 = pSpatialReference;
                            var pRasterWS = m_memory.OutiName.Open() as IRasterWorkspaceEx;
                            m_pRasterDataset = pRasterWS.CreateRasterDataset(outName, bandCount, rstPixelType.PT_FLOAT, pRasterStorageDef, "DEFAULTS", pRasterDef, pGeometryDef);
                            comReleaser.ManageLifetime(m_pRasterDataset);

                            IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
                            pRaster = pRasterDataset2.CreateFullRaster();
                            comReleaser.ManageLifetime(pRaster);
                            pRaster.ResampleMethod = rstResamplingTypes.RSP_BilinearInterpolation;
                            IRasterProps pRasterProps = (IRasterProps)pRaster;
                            pRasterProps.NoDataValue = -9999f;
                            IEnvelope pEnvelope;
                            pEnvelope = new EnvelopeClass();
                            pEnvelope.PutCoords(xMinNode, yMinNode, xMaxNode, yMaxNode);
                            pRasterProps.Extent = pEnvelope;
                            pRasterProps.Height = nHeight;
                            pRasterProps.Width = nWidth;
                            pRasterProps.SpatialReference = pSpatialReference;
                            pRasterProps.PixelType = rstPixelType.PT_FLOAT;
                        }
                        else
                        {
                            // 出力先ラスタ名の安全な名前を作成
                            string outName = CheckExist2(pRasterWorkspace, pTag);

                            // 1. Create a new Raster Dataset
                            m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);

                            // Release the Raster dataset at the end.
                            comReleaser.ManageLifetime(m_pRasterDataset);

                            // 2. Get the band collection frm the raster dataset
                            IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

                            // ノーデータ値をセット
                            IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
                            IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
                            pIRasterProps.NoDataValue = -9999;

                            IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
                            // 3.Create an empty raster from the raster dataset
                            pRaster = pRasterDataset2.CreateFullRaster();
                        }
                    }

                    // Only the dataset's name is kept beyond the releaser block; the raster is
                    // reopened from it for statistics.
                    pName = ((m_pRasterDataset as ESRI.ArcGIS.Geodatabase.IDataset).FullName);
                    // 出力メッシュ数カウンタ初期化
                    iMeshPoint = 0;
                    // 2次メッシュからの出力
                    if ((pSecType == 1))
                    {
                        // 入力ファイル名
                        string oldFile = InFile;
                        // Second pass for the single file. iMeshPoint was reset to 0 above, so the
                        // offsets come from the slot filled in the first pass.
                        m_memory.Message.AddMessage(Path.GetFileName(oldFile) + "(Raster)を処理します");
                        // キャンセルの確認
                        if ((m_memory.TrackCancel != null))
                        {
                            if (!(m_memory.TrackCancel.Continue()))
                            {
                                // 処理中断
                                return true;
                            }
                        }

                        // 配列の初期化
                        float[,] v2FGIoutput = new float[rasterWidth, rasterHeight];
                        // The array is indexed [column, row] and sized from the first header's
                        // grid counts. Every cell starts at -9999, so cells the XML does not list
                        // stay NoData.
                        for (int kai = 0; kai < rasterWidth; kai++)
                        {
                            for (int kai2 = 0; kai2 < rasterHeight; kai2++)
                            {
                                v2FGIoutput[kai, kai2] = -9999;
                            }
                        }

                        double xMaxTmp = 0.0;
                        double yMaxTmp = 0.0;
                        // Pixel offset of this mesh inside the raster: columns counted from the
                        // raster's west edge using the mesh's west bound, and rows counted down
                        // from the north edge using the mesh's north bound. A mesh whose west
                        // bound lies 0.5 degrees east of the raster's gives 1800000 / 1600 = 1125
                        // columns.
                        xMaxTmp = ToHalfAdjust(meshXMinNode[iMeshPoint] * 3600 * 1000, 0);
                        double pixelX = ToHalfAdjust((xMaxTmp - xMax) / rasterXMin, 0);
                        yMaxTmp = ToHalfAdjust(meshYMinNode[iMeshPoint] * 3600 * 1000, 0);
                        double pixelY = ToHalfAdjust((yNext - yMaxTmp) / rasterYMin, 0);

                        // Create the pixel block that writes to the raster in this instance it is set to its maximum extent
                        MakePixelData(oldFile, 0, 0, ref v2FGIoutput);
                        IPnt NewPntSize = null;
                        IPnt CurPnt = null;
                        CurPnt = new ESRI.ArcGIS.DataSourcesRaster.DblPntClass();
                        CurPnt.SetCoords(0, 0);
                        NewPntSize = new ESRI.ArcGIS.DataSourcesRaster.DblPntClass();
                        NewPntSize.SetCoords(rasterWidth, rasterHeight);
                        // The pixel block matches the mesh grid exactly, and band 0 takes the
                        // float array directly. The array's first dimension must therefore be the
                        // column count.
                        IPixelBlock3 pixelblock = (IPixelBlock3)pRaster.CreatePixelBlock(NewPntSize);
                        comReleaser.ManageLifetime(pixelblock);
                        pixelblock.set_PixelType(0, rstPixelType.PT_FLOAT);
                        pixelblock.set_PixelData(0, v2FGIoutput);
                        // Mask them so that we only extract the relevent parts that we want to write
                        pixelblock.Mask(-9999f);
                        //Move it off upper corner
                        IPnt pUpperLeft = new PntClass();
                        // The write position is the block's top-left pixel in raster coordinates,
                        // taken from the offsets computed above.
                        pUpperLeft.SetCoords(pixelX, pixelY);
                        // 3. Write the block to the raster
                        IRasterEdit pRasterEdit = (IRasterEdit)pRaster;
                        // Write stores the block at that offset in the raster returned by
                        // CreateFullRaster.
                        pRasterEdit.Write(pUpperLeft, (IPixelBlock)pixelblock);
                        pRasterEdit.Refresh();
                        iMeshPoint += 1;
                    }
                    else
                    {
                        // Enumerates the same Hashtable as the first pass, in the same key order,
                        // which keeps iMeshPoint aligned with meshXMinNode and meshYMinNode.
                        foreach (string strFile in hshInFile.Keys)
                        {
                            // 入力ファイル名
                            string oldFile = hshInFile[strFile].ToString();
                            m_memory.Message.AddMessage(Path.GetFileName(oldFile) + "(Raster)を処理します");
                            // キャンセルの確認
                            if ((m_memory.TrackCancel != null))
                            {
                                // A cancel returns true after earlier meshes have been written.
                                // Statistics and pyramids are then not computed.
                                if (!(m_memory.TrackCancel.Continue()))
                                {
                                    // 処理中断
                                    return true;
                                }
                            }

                            // 配列の初期化
                            float[,] v2FGIoutput = new float[rasterWidth, rasterHeight];
                            for (int kai = 0; kai < rasterWidth; kai++)
                            {
                                for (int kai2 = 0; kai2 < rasterHeight; kai2++)
                                {
                                    v2FGIoutput[kai, kai2] = -9999;
                                }
                            }

                            double xMaxTmp = 0.0;
                            double yMaxTmp = 0.0;
                            // Each mesh gets its own column and row offset within the mosaic,
                            // computed as in the single-file case.
                            xMaxTmp = ToHalfAdjust(meshXMinNode[iMeshPoint] * 3600 * 1000, 0);
                            double pixelX = ToHalfAdjust((xMaxTmp - xMax) / rasterXMin, 0);
                            yMaxTmp = ToHalfAdjust(meshYMinNode[iMeshPoint] * 3600 * 1000, 0);
                            double pixelY = ToHalfAdjust((yNext - yMaxTmp) / rasterYMin, 0);

                            // Create the pixel block that writes to the raster in this instance it is set to its maximum extent
                            MakePixelData(oldFile, 0, 0, ref v2FGIoutput);
                            IPnt NewPntSize = null;
                            IPnt CurPnt = null;
                            CurPnt = new ESRI.ArcGIS.DataSourcesRaster.DblPntClass();
                            CurPnt.SetCoords(0, 0);
                            NewPntSize = new ESRI.ArcGIS.DataSourcesRaster.DblPntClass();
                            NewPntSize.SetCoords(rasterWidth, rasterHeight);
                            IPixelBlock3 pixelblock = (IPixelBlock3)pRaster.CreatePixelBlock(NewPntSize);
                            comReleaser.ManageLifetime(pixelblock);
                            pixelblock.set_PixelType(0, rstPixelType.PT_FLOAT);
                            pixelblock.set_PixelData(0, v2FGIoutput);
                            // Mask them so that we only extract the relevent parts that we want to write
                            pixelblock.Mask(-9999f);
                            //Move it off upper corner
                            IPnt pUpperLeft = new PntClass();
                            pUpperLeft.SetCoords(pixelX, pixelY);
                            // 3. Write the block to the raster
                            IRasterEdit pRasterEdit = (IRasterEdit)pRaster;
                            pRasterEdit.Write(pUpperLeft, (IPixelBlock)pixelblock);
                            pRasterEdit.Refresh();
                            // Advances to the next file's origin slot, matching the key order of
                            // the first pass.
                            iMeshPoint += 1;
                        }
                    }
                }

                // 強制的なガーベジコレクタ
                System.GC.Collect();

                // The dataset is reopened from its saved name after the write block's objects have
                // been released.
                using (ComReleaser cr = new ComReleaser())
                {
                    IRasterDataset pRDS = pName.Open() as IRasterDataset;
                    cr.ManageLifetime(pRDS);
                    // Statistics and default pyramids are best-effort. Any error in this block is
                    // swallowed, and the method still returns true.
                    try
                    {
                        IRasterDatasetEdit pRasterDatasetEdit = (IRasterDatasetEdit)pRDS;
                        pRasterDatasetEdit.ComputeStats(0);
                        IRasterPyramid pPyramids = pRDS as IRasterPyramid;
                        // we use the defaults, same as Pyramid Layer default
                        pPyramids.Create();
                    }
                    catch
                    {
                    }
                }

                return true;
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }

        /// <summary>
        /// 規定桁で四捨五入
        /// </summary>
        /// <param name="dValue"></param>
        /// <param name="iDigits"></param>
        /// <returns></returns>
        private static double ToHalfAdjust(double dValue, int iDigits)
        {
            // Rounds half away from zero at iDigits decimal places: 2.5 gives 3, −2.5 gives −3,
            // and with iDigits 1, 1.25 gives 1.3. Zero takes the Ceiling path and gives 0. The
            // raster code always passes 0 digits to get whole units.
            double dCoef = System.Math.Pow(10, iDigits);

            return dValue > 0 ? System.Math.Floor((dValue * dCoef) + 0.5) / dCoef :
                                System.Math.Ceiling((dValue * dCoef) - 0.5) / dCoef;
        }

        /// <summary>
        /// 出力ターゲットの重複チェック
        /// </summary>
        /// <param name="pWs"></param>
        /// <param name="pLName"></param>
        /// <returns></returns>
        private static string CheckExist1(IFeatureWorkspace pWs, string pLName)
        {
            // Returns the first name that fails to open: pLName itself if OpenFeatureClass throws
            // for it, otherwise pLName_1, pLName_2 and so on, up to pLName_49999. Any error counts
            // as free, not only a missing class. If every candidate opens, pLName is returned
            // unchanged. An error outside the inner tries gives null.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    try
                    {
                        // 既に存在するフィーチャクラス名
                        IFeatureClass pfclass = pWs.OpenFeatureClass(pLName);
                        // Each class opened while probing is registered so it is released when the
                        // method returns.
                        comReleaser.ManageLifetime(pfclass);
                    }
                    catch (Exception ex)
                    {
                        // エラーの場合は、引数の名称を使用する
                        ex.Data.Clear();
                        return pLName;
                    }
                    string strNewName;
                    // The counter starts at 1. For example, when Tag1 and Tag1_1 both exist,
                    // Tag1_2 is returned.
                    for (int count = 1; count < 50000; count++)
                    {
                        // 新規名称を作成
                        strNewName = pLName + "_" + count;
                        try
                        {
                            // 既に存在するフィーチャクラス名に変更して確認
                            IFeatureClass pfclass = pWs.OpenFeatureClass(strNewName);
                            comReleaser.ManageLifetime(pfclass);
                        }
                        catch (Exception ex)
                        {
                            // エラーの場合は、新規名称を使用する
                            ex.Data.Clear();
                            return strNewName;
                        }
                    }
                    return pLName;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// 出力ターゲットの重複チェック
        /// </summary>
        /// <param name="pWs"></param>
        /// <param name="pLName"></param>
        /// <returns></returns>
        private static string CheckExist2(IRasterWorkspace2 pWs, string pLName)
        {
            // The same search as CheckExist1, for raster datasets. A name ending in .img, in any
            // case, gets the counter before the extension: DEMx.img becomes DEMx_1.img, then
            // DEMx_2.img.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    try
                    {
                        // 既に存在するラスタ名
                        IRasterDataset pRasterDataset = pWs.OpenRasterDataset(pLName);
                        comReleaser.ManageLifetime(pRasterDataset);
                    }
                    catch (Exception ex)
                    {
                        // エラーの場合は、引数の名称を使用する
                        ex.Data.Clear();
                        return pLName;
                    }
                    string strNewName;
                    for (int count = 1; count < 50000; count++)
                    {
                        // 新規名称を作成
                        if (pLName.Substring(pLName.Length - 4).ToLower() == ".img")
                        {
                            strNewName = pLName.Substring(0, pLName.Length - 4) + "_" + count + ".img";
                        }
                        else
                        {
                            strNewName = pLName + "_" + count;
                        }

                        try
                        {
                            // 既に存在するラスタ名に変更して確認
                            IRasterDataset pRasterDataset = pWs.OpenRasterDataset(strNewName);
                            comReleaser.ManageLifetime(pRasterDataset);
                        }
                        catch (Exception ex)
                        {
                            // エラーの場合は、新規名称を使用する
                            ex.Data.Clear();
                            return strNewName;
                        }
                    }
                    return pLName;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// MakePixelData
        /// </summary>
        /// <param name="pinFile">入力ファイル</param>
        /// <param name="pStartX">書き出しX座標</param>
        /// <param name="pStartY">書き出しY座標</param>
        /// <param name="pValue">ピクセルデータ</param>
        private void MakePixelData(string pinFile, double pStartX, double pStartY, ref float[,] pValue)
        {
            // Loads the whole DEM file with schema-aware reading and copies each fgd:alti value
            // into pValue at [column + pStartX, row + pStartY]. Only cells the file lists are
            // written.
            try
            {
                string appDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                string schemaUri;
                string jpsUri;
                string jpsSchemaUri;
                // getSchema picks schema paths from the spec-version text in the file header. The
                // paths are resolved under the executable's folder.
                getSchema(pinFile, out schemaUri, out jpsUri, out jpsSchemaUri);
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.Schemas.Add("http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema", appDir + schemaUri);
                settings.Schemas.Add(jpsSchemaUri, appDir + jpsUri);
                settings.ValidationType = ValidationType.Schema;
                // The handler is attached to the schema set, so it receives events raised while
                // these schemas are added. ValidationEventHandler ignores them.
                settings.Schemas.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(ValidationEventHandler);
                using (XmlReader reader = XmlReader.Create(pinFile, settings))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(reader);
                    XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
                    ns.AddNamespace("fgd", "http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema");
                    ns.AddNamespace("jps", jpsSchemaUri);
                    // All DEM elements in the file write into the same array, using the same
                    // pStartX and pStartY offsets.
                    XmlNodeList featureNodes = doc.SelectNodes("/fgd:GI/fgd:dataset/fgd:DEM", ns);

                    bool firstCheckGeoCoord = true;
                    for (int j = 0; j < featureNodes.Count; j++)
                    {
                        XmlNode HighNode = featureNodes[j].SelectSingleNode("fgd:mesh ", ns);
                        string mesh = HighNode.InnerText;
                        HighNode = featureNodes[j].SelectSingleNode("fgd:coverage/jps:valueAssignment/jps:CV_GridValuesMatrix/jps:extent/jps:high/jps:coordValues", ns);
                        string[] rasterWidthHeight = HighNode.InnerText.Split(" ".ToCharArray());
                        HighNode = featureNodes[j].SelectSingleNode("fgd:coverage/jps:valueAssignment/jps:CV_GridValuesMatrix/jps:startSequence/jps:coordValues", ns);
                        string[] rasterStart = HighNode.InnerText.Split(" ".ToCharArray());
                        // high holds the highest column and row index, so adding 1 gives the
                        // counts. Only the width is needed, because rows advance by wrapping.
                        int rasterWidth = int.Parse(rasterWidthHeight[0]) + 1;
                        int rasterHeight = int.Parse(rasterWidthHeight[1]) + 1; // これを使っていない

                        //-- 座標系の取得
                        XmlNode coverageNode = featureNodes[j].SelectSingleNode("fgd:coverage", ns);
                        // Only the first DEM element's CRS uuidref is checked. The warning fires
                        // when it does not contain GeographicCoordinate, compared without regard
                        // to case.
                        if (firstCheckGeoCoord == true) {
                            XmlNode CRSNode = coverageNode.SelectSingleNode("jps:CRS", ns);
                            if (CRSNode != null && CRSNode.Attributes["uuidref"] != null) {
                                var uuid = CRSNode.Attributes["uuidref"].Value;
                                if (uuid.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0) {
                                    m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
                                }
                            }
                            firstCheckGeoCoord = false;
                        }
                        //--

                        XmlNodeList AltiValueNodes = coverageNode.SelectNodes("jps:valueAssignment/jps:CV_GridValuesMatrix/jps:values/jps:memberValue/fgd:alti", ns);
                        XmlNode RangeSet = coverageNode.SelectSingleNode("jps:valueAssignment/jps:CV_GridValuesMatrix", ns);
                        // Values are laid out row by row from the startSequence position. After
                        // each value the column advances, and once it passes rasterWidth − 1 it
                        // wraps to 0 on the next row. With width 3 and start 1 0, values go to
                        // (1,0), (2,0), (0,1), (1,1) and so on.
                        int widthCount = int.Parse(rasterStart[0]);
                        int heightCount = int.Parse(rasterStart[1]);
                        int counter = 0;
                        foreach (XmlNode altiValue in AltiValueNodes)
                        {
                            counter++;
                            if (widthCount > (rasterWidth - 1))
                            {
                                widthCount = 0;
                                heightCount++;
                            }
                            // float.Parse uses the current culture and throws on text it cannot
                            // read. That ends the fill at that value through the catch below.
                            pValue[(int)(widthCount + pStartX), (int)(heightCount + pStartY)] = float.Parse(altiValue.InnerText);
                            widthCount++;
                            // キャンセルの確認
                            if ((m_memory.TrackCancel != null))
                            {
                                m_memory.TrackCancel.Continue();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                m_memory.Message.AddError(-1, e.ToString());
            }
        }
        #endregion
        #region "Point Shape出力処理"
        /// <summary>
        /// MakeShapeFile_Point
        /// </summary>
        /// <param name="pinFile"></param>
        /// <param name="pTag"></param>
        /// <param name="pOutFClass"></param>
        /// <returns></returns>
        private bool MakeShapeFile_Point(string pinFile, string pTag, IFeatureClass pOutFClass)
        {
            // Reads one XML file, finds every fgd:<tag> element under /fgd:GI/fgd:dataset, and
            // inserts one point feature per element into pOutFClass, carrying its id, common
            // attributes and tag attributes. Features go through a buffered insert cursor, and
            // Flush runs after the last element.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // 出力数をカウントアップ
                    ExportCnt++;
                    string appDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    string schemaUri;
                    string jpsUri;
                    string jpsSchemaUri;
                    getSchema(pinFile, out schemaUri, out jpsUri, out jpsSchemaUri);
                    XmlReaderSettings settings = new XmlReaderSettings();
                    settings.Schemas.Add("http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema", appDir + schemaUri);
                    settings.Schemas.Add(jpsSchemaUri, appDir + jpsUri);
                    settings.ValidationType = ValidationType.Schema;
                    settings.Schemas.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(ValidationEventHandler);
                    using (XmlReader reader = XmlReader.Create(pinFile, settings))
                    {
                        m_memory.Message.AddMessage(Path.GetFileName(pinFile) + "(Point)を処理します");
                        XmlDocument doc = new XmlDocument();
                        doc.Load(reader);
                        XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
                        ns.AddNamespace("fgd", "http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema");
                        ns.AddNamespace("jps", jpsSchemaUri);
                        //タグ名のFeatureノードを選択する
                        IFeatureCursor ICrsNew = pOutFClass.Insert(true);
                        comReleaser.ManageLifetime(ICrsNew);
                        XmlNodeList featureNodes = doc.SelectNodes("/fgd:GI/fgd:dataset/fgd:" + pTag, ns);
                        bool firstCheckGeoCoord = true;
                        for (int j = 0; j < featureNodes.Count; j++)
                        {
                            #region "共通属性値の処理"
                            XmlDocument pointDoc = new XmlDocument();
                            // Each element is reloaded as its own document, so the XPath below can
                            // start at the element as the document root. The namespace manager
                            // built for the outer document is reused for these queries.
                            pointDoc.LoadXml(featureNodes[j].OuterXml);
                            //この取得方法は特に注意が必要
                            XmlNode pointfeatureNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:pos", ns);

                            //-- 座標系の取得
                            if (firstCheckGeoCoord == true) {
                                // Only the first element's pos is checked for a jps:CRS child. If
                                // that child is missing or has no uuidref, no datum check happens
                                // for this file.
                                XmlNode CRSNode = pointfeatureNode.SelectSingleNode("jps:CRS", ns);
                                if (CRSNode != null && CRSNode.Attributes["uuidref"] != null) {
                                    var uuid = CRSNode.Attributes["uuidref"].Value;
                                    if (uuid.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0) {
                                        m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
                                    }   
                                }
                                firstCheckGeoCoord = false;
                            }
                            //--

                            string sPostList = pointfeatureNode.InnerText;
                            // The pos text is split on single spaces. The first token goes to
                            // dLongitude and the second to dLatitude, and PutCoords(dLatitude,
                            // dLongitude) makes the second token X and the first Y. For 35.5
                            // 139.75 the point is X 139.75, Y 35.5. A token that does not parse
                            // leaves 0.
                            string[] tmpar = sPostList.Split(" ".ToCharArray());
                            double dLatitude, dLongitude;
                            double.TryParse(tmpar[0], out dLongitude);
                            double.TryParse(tmpar[1], out dLatitude);
                            // ポイントを作成
                            IPoint pPoint = new PointClass();
                            // ポイントをセット
                            pPoint.PutCoords(dLatitude, dLongitude);
                            // Create a feature buffer.
                            IFeatureBuffer pFeatureBuffer = pOutFClass.CreateFeatureBuffer();
                            // Assign the geometry to this feature
                            pFeatureBuffer.Shape = (IGeometry)pPoint;
                            // 属性情報をセットする
                            string id = pointDoc.DocumentElement.Attributes["id"].Value;
                            // The element's id attribute fills the ID field. An element without id
                            // throws here, and the whole file ends with false.
                            pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField("id"), (object)id);
                            string attrValue = "";
                            // 共通項目のみ反映
                            long CntA = 0;
                            // For each common field, the child element named by its TagName is
                            // read. Absent elements leave the field unset; present ones are
                            // written as the element's text.
                            for (CntA = 0; CntA < m_memory.manager.XMLConfig["FGDFeature"].Fields.Count; CntA++)
                            {
                                string strFieldName = "";
                                strFieldName = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)CntA].TagName.ToUpper();
                                if (strFieldName == "FID")
                                {
                                    strFieldName = "TFID";
                                }
                                XmlNode attrNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:" + m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)CntA].TagName, ns);
                                if ((attrNode != null))
                                {
                                    attrValue = attrNode.InnerText;
                                    // The lookup name uses the same FID-to-TFID rename as
                                    // MakeFeatureClass, so both places must produce the same name
                                    // for a field to be found.
                                    pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField(strFieldName), (object)attrValue);
                                }
                            }
                            #endregion
                            #region "指定タグ属性の処理"
                            //指定タグ属性の処理　フィールド数の分だけ繰り返す
                            for (int Cnt = 0; Cnt < m_memory.manager.XMLConfig[pTag].Fields.Count; Cnt++)
                            {
                                string strFieldName = "";
                                strFieldName = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName.ToUpper();
                                if (strFieldName == "FID")
                                {
                                    strFieldName = "TFID";
                                }
                                // Tag attributes follow the same pattern. Any error here is not
                                // caught per field, so it ends the whole file with false.
                                XmlNode attrNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:" + m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName, ns);
                                if ((attrNode != null))
                                {
                                    attrValue = attrNode.InnerText;
                                    pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField(strFieldName), (object)attrValue);
                                }
                            }
                            #endregion

                            //バッファにストック
                            ICrsNew.InsertFeature(pFeatureBuffer);
                            // キャンセルの確認
                            if ((m_memory.TrackCancel != null))
                            {
                                // A cancel after a feature has been inserted returns true without
                                // reaching Flush.
                                if (!(m_memory.TrackCancel.Continue()))
                                {
                                    // 処理中断
                                    return true;
                                }
                            }
                        }
                        //ファイルに書きこみ
                        ICrsNew.Flush();
                    }
                }

                return true;
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }
        #endregion
        #region "Line Shape出力処理"
        /// <summary>
        /// MakeShapeFile_Line
        /// </summary>
        /// <param name="pinFile"></param>
        /// <param name="pTag"></param>
        /// <param name="pOutFClass"></param>
        /// <returns></returns>
        private bool MakeShapeFile_Line(string pinFile, string pTag, IFeatureClass pOutFClass)
        {
            // Same flow as MakeShapeFile_Point, except that geometry comes from fgd:loc and each
            // element becomes a one-part polyline.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // 出力数をカウントアップ
                    ExportCnt++;
                    string appDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    string schemaUri;
                    string jpsUri;
                    string jpsSchemaUri;
                    getSchema(pinFile, out schemaUri, out jpsUri, out jpsSchemaUri);
                    XmlReaderSettings settings = new XmlReaderSettings();
                    settings.Schemas.Add("http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema", appDir + schemaUri);
                    settings.Schemas.Add(jpsSchemaUri, appDir + jpsUri);
                    settings.ValidationType = ValidationType.Schema;
                    settings.Schemas.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(ValidationEventHandler);
                    using (XmlReader reader = XmlReader.Create(pinFile, settings))
                    {
                        m_memory.Message.AddMessage(Path.GetFileName(pinFile) + "(Line)を処理します");
                        XmlDocument doc = new XmlDocument();
                        doc.Load(reader);
                        XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
                        ns.AddNamespace("fgd", "http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema");
                        ns.AddNamespace("jps", jpsSchemaUri);
                        //タグ名のFeatureノードを選択する
                        IFeatureCursor ICrsNew = pOutFClass.Insert(true);
                        comReleaser.ManageLifetime(ICrsNew);
                        XmlNodeList featureNodes = doc.SelectNodes("/fgd:GI/fgd:dataset/fgd:" + pTag, ns);
                        bool firstCheckGeoCoord = true;
                        for (int j = 0; j < featureNodes.Count; j++)
                        {
                            #region "共通属性値の処理"
                            XmlDocument pointDoc = new XmlDocument();
                            pointDoc.LoadXml(featureNodes[j].OuterXml);
                            //この取得方法は特に注意が必要
                            XmlNode pointfeatureNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:loc", ns);
                            
                            //-- 座標系の取得
                            if (firstCheckGeoCoord == true) {
                                // Datum check on the first element's loc, under the same rules as
                                // for points.
                                XmlNode CRSNode = pointfeatureNode.SelectSingleNode("jps:CRS", ns);
                                if (CRSNode != null && CRSNode.Attributes["uuidref"] != null) {
                                    var uuid = CRSNode.Attributes["uuidref"].Value;
                                    if (uuid.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0) {
                                        m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
                                    }
                                }
                                firstCheckGeoCoord = false;
                            }
                            //--

                            XmlNode rosenNode = pointfeatureNode.SelectSingleNode("jps:segment/jps:GM_LineString/jps:controlPoint", ns);
                            XmlNodeList rosenPointList = rosenNode.SelectNodes("jps:column", ns);

                            // Points are collected into a single Path, which is then added as the
                            // only part of a new Polyline. Type.Missing for the before and after
                            // arguments appends at the end.
                            IPointCollection pPointCollection = new PathClass();
                            IGeometryCollection pGeometryCollection = new PolylineClass();
                            object o = System.Type.Missing;
                            for (int i = 0; i < rosenPointList.Count; i++)
                            {
                                string tmpPointRosenList = rosenPointList[i].InnerText;
                                string[] tmpar = tmpPointRosenList.Split(" ".ToCharArray());
                                double dLatitude, dLongitude;
                                // The same token order as for points: the second token becomes X
                                // and the first becomes Y; unparsed tokens give 0.
                                double.TryParse(tmpar[0], out dLongitude);
                                double.TryParse(tmpar[1], out dLatitude);

                                // ポイントを作成
                                IPoint pPoint = new PointClass();

                                // ポイントをセット
                                pPoint.PutCoords(dLatitude, dLongitude);
                                object inBefore = System.Type.Missing;
                                object inAfter = System.Type.Missing;
                                pPointCollection.AddPoint(pPoint, ref inBefore, ref inAfter);
                            }
                            // adding the path to the geometry collection
                            pGeometryCollection.AddGeometry((IGeometry)pPointCollection, ref o, ref o);

                            // Allocating the geometry collection to create the final geometry
                            IGeometry pGeometry = (IGeometry)pGeometryCollection;
                            // Create a feature buffer.
                            IFeatureBuffer pFeatureBuffer = pOutFClass.CreateFeatureBuffer();
                            // Assign the geometry to this feature
                            pFeatureBuffer.Shape = pGeometry;
                            // 属性情報をセットする
                            string id = pointDoc.DocumentElement.Attributes["id"].Value;
                            // The ID lookup and the common attributes behave as in the point
                            // writer; errors there end the file with false.
                            pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField("id"), (object)id);
                            string attrValue = "";
                            // 共通項目のみ反映
                            long CntA = 0;
                            for (CntA = 0; CntA < m_memory.manager.XMLConfig["FGDFeature"].Fields.Count; CntA++)
                            {
                                string strFieldName = "";
                                strFieldName = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)CntA].TagName.ToUpper();
                                if (strFieldName == "FID")
                                {
                                    strFieldName = "TFID";
                                }
                                XmlNode attrNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:" + m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)CntA].TagName, ns);
                                if ((attrNode != null))
                                {
                                    attrValue = attrNode.InnerText;
                                    pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField(strFieldName), (object)attrValue);
                                }
                            }
                            #endregion
                            #region "指定タグ属性の処理"
                            //指定タグ属性の処理　フィールド数の分だけ繰り返す
                            for (int Cnt = 0; Cnt < m_memory.manager.XMLConfig[pTag].Fields.Count; Cnt++)
                            {
                                string strFieldName = "";
                                strFieldName = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName.ToUpper();
                                if (strFieldName == "FID")
                                {
                                    strFieldName = "TFID";
                                }
                                // Unlike the point writer, an error while setting one tag
                                // attribute is swallowed here, so the feature is still inserted
                                // without that value.
                                try
                                {
                                    XmlNode attrNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:" + m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName, ns);
                                    if ((attrNode != null))
                                    {
                                        attrValue = attrNode.InnerText;
                                        pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField(strFieldName), (object)attrValue);
                                    }
                                }
                                catch
                                {
                                }
                            }
                            #endregion

                            //バッファにストック
                            ICrsNew.InsertFeature(pFeatureBuffer);
                            // キャンセルの確認
                            if ((m_memory.TrackCancel != null))
                            {
                                // A cancel returns true without Flush, as in the point writer.
                                if (!(m_memory.TrackCancel.Continue()))
                                {
                                    // 処理中断
                                    return true;
                                }
                            }
                        }
                        //ファイルに書きこみ
                        ICrsNew.Flush();
                    }
                }

                return true;
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }
        #endregion
        #region "ポリゴンShape出力処理"
        /// <summary>
        /// MakeShapeFile_Polygon
        /// </summary>
        /// <param name="pinFile"></param>
        /// <param name="pTag"></param>
        /// <param name="pOutFClass"></param>
        /// <returns></returns>
        private bool MakeShapeFile_Polygon(string pinFile, string pTag, IFeatureClass pOutFClass)
        {
            // Same flow again, with geometry taken from the exterior ring of fgd:area.
            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    // 出力フィーチャクラスの空間参照を取得
                    ISpatialReference pSpatialReference = (pOutFClass as IGeoDataset).SpatialReference;
                    // 出力数をカウントアップ
                    ExportCnt++;
                    string appDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                    string schemaUri;
                    string jpsUri;
                    string jpsSchemaUri;
                    getSchema(pinFile, out schemaUri, out jpsUri, out jpsSchemaUri);
                    //入力されたXMLが正しいか否かをチェック
                    XmlReaderSettings settings = new XmlReaderSettings();
                    settings.Schemas.Add("http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema", appDir + schemaUri);
                    settings.Schemas.Add(jpsSchemaUri, appDir + jpsUri);

                    settings.ValidationType = ValidationType.Schema;
                    settings.Schemas.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(ValidationEventHandler);
                    using (XmlReader reader = XmlReader.Create(pinFile, settings))
                    {
                        m_memory.Message.AddMessage(Path.GetFileName(pinFile) + "(Polygon)を処理します");
                        //Load the file and its child node
                        XmlDocument doc = new XmlDocument();
                        doc.Load(reader);
                        XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
                        ns.AddNamespace("fgd", "http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema");
                        ns.AddNamespace("jps", jpsSchemaUri);
                        //タグ名のFeatureノードを選択する
                        IFeatureCursor ICrsNew = pOutFClass.Insert(true);
                        comReleaser.ManageLifetime(ICrsNew);
                        XmlNodeList featureNodes = doc.SelectNodes("/fgd:GI/fgd:dataset/fgd:" + pTag, ns);
                        bool firstCheckGeoCoord = true;
                        for (int j = 0; j < featureNodes.Count; j++)
                        {
                            #region "共通属性値の処理"
                            XmlDocument pointDoc = new XmlDocument();
                            pointDoc.LoadXml(featureNodes[j].OuterXml);
                            //この取得方法は特に注意が必要
                            XmlNode pointfeatureNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:area ", ns);

                            //-- 座標系の取得
                            if (firstCheckGeoCoord == true) {
                                // Datum check on the first element's area, under the same rules as
                                // for points and lines.
                                XmlNode CRSNode = pointfeatureNode.SelectSingleNode("jps:CRS", ns);
                                if (CRSNode != null && CRSNode.Attributes["uuidref"] != null) {
                                    var uuid = CRSNode.Attributes["uuidref"].Value;
                                    if (uuid.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0) {
                                        m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
                                    }
                                }
                                firstCheckGeoCoord = false;
                            }
                            //--

                            XmlNode PatchNode = pointfeatureNode.SelectSingleNode("jps:patch/jps:GM_Polygon/jps:boundary/jps:exterior/jps:generator/jps:GM_OrientableCurve/jps:segment/jps:GM_LineString/jps:controlPoint", ns);
                            XmlNodeList PosList = PatchNode.SelectNodes("jps:column", ns);
                            // Vertices are added directly to a new Polygon through its point
                            // collection.
                            IPointCollection pPointCollection = new PolygonClass();
                            object o = System.Type.Missing;
                            // An empty vertex list only warns. The empty geometry is still
                            // inserted below.
                            if (PosList.Count == 0)
                            {
                                m_memory.Message.AddWarning("Geometry is empty");
                            }
                            for (int k = 0; k < PosList.Count; k++)
                            {
                                string tmpPostList = PosList[k].InnerText;
                                string[] tmpar = tmpPostList.Split(" ".ToCharArray());
                                double dLatitude, dLongitude;
                                // The same token order as for points and lines: the second token
                                // becomes X and the first becomes Y.
                                double.TryParse(tmpar[0], out dLongitude);
                                double.TryParse(tmpar[1], out dLatitude);
                                // ポイントを作成
                                IPoint pPoint = new PointClass();
                                // ポイントをセット
                                pPoint.PutCoords(dLatitude, dLongitude);
                                object inBefore = System.Type.Missing;
                                object inAfter = System.Type.Missing;
                                pPointCollection.AddPoint(pPoint, ref inBefore, ref inAfter);
                            }
                            IGeometry pGeometry = (IGeometry)pPointCollection;
                            pGeometry.SpatialReference = pSpatialReference;
                            ITopologicalOperator pTopo = pGeometry as ITopologicalOperator;
                            // Simplify can reorder or clean the ring, and a degenerate ring can
                            // become empty. An empty result triggers the second warning, but the
                            // feature is still inserted.
                            pTopo.Simplify();
                            if (pGeometry.IsEmpty)
                            {
                                m_memory.Message.AddWarning("Geometry is empty");
                            }
                            IFeatureBuffer pFeatureBuffer = pOutFClass.CreateFeatureBuffer();
                            pFeatureBuffer.Shape = pGeometry;
                            //属性情報をセットする
                            string id = pointDoc.DocumentElement.Attributes["id"].Value;
                            // The ID and common attributes are set as in the point writer, and an
                            // error there ends the file with false.
                            pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField("id"), (object)id);
                            string attrValue = "";
                            // 共通項目のみ反映
                            long CntA = 0;
                            for (CntA = 0; CntA < m_memory.manager.XMLConfig["FGDFeature"].Fields.Count; CntA++)
                            {
                                string strFieldName = "";
                                strFieldName = m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)CntA].TagName.ToUpper();
                                if (strFieldName == "FID")
                                {
                                    strFieldName = "TFID";
                                }
                                XmlNode attrNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:" + m_memory.manager.XMLConfig["FGDFeature"].Fields[(int)CntA].TagName, ns);
                                if ((attrNode != null))
                                {
                                    attrValue = attrNode.InnerText;
                                    pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField(strFieldName), (object)attrValue);
                                }
                            }
                            #endregion
                            #region "指定タグ属性の処理"
                            for (int Cnt = 0; Cnt < m_memory.manager.XMLConfig[pTag].Fields.Count; Cnt++)
                            {
                                // The whole per-field step, including the rename, sits inside the
                                // try, so any error skips just that attribute.
                                try
                                {
                                    string strFieldName = "";
                                    strFieldName = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName.ToUpper();
                                    if (strFieldName == "FID")
                                    {
                                        strFieldName = "TFID";
                                    }
                                    XmlNode attrNode = pointDoc.SelectSingleNode("fgd:" + pTag + "/fgd:" + m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName, ns);
                                    if ((attrNode != null))
                                    {
                                        attrValue = attrNode.InnerText;
                                        pFeatureBuffer.set_Value(pFeatureBuffer.Fields.FindField(strFieldName), (object)attrValue);
                                    }
                                }
                                catch
                                {
                                }
                            }
                            #endregion
                            //バッファにストック
                            ICrsNew.InsertFeature(pFeatureBuffer);
                            // キャンセルの確認
                            if ((m_memory.TrackCancel != null))
                            {
                                if (!(m_memory.TrackCancel.Continue()))
                                {
                                    // 処理中断
                                    reader.Close();
                                    return true;
                                }
                            }
                        }
                        //ファイルに書きこみ
                        ICrsNew.Flush();
                    }
                }

                return true;
            }
            catch (Exception exError)
            {
                m_memory.Message.AddError(-1, exError.ToString());
                return false;
            }
        }
        #endregion
        #region "XML検証処理"
        /// <summary>
        /// ValidationEventHandler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ValidationEventHandler(object sender, System.Xml.Schema.ValidationEventArgs e)
        {
        }

        /// <summary>
        /// getSchema
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="schemaUri"></param>
        /// <param name="jpsUri"></param>
        /// <param name="jpsSchemaUri"></param>
        private void getSchema(string filePath, out string schemaUri, out string jpsUri, out string jpsSchemaUri)
        {
            // 初期値はJPGIS2.1(2009-05)のスキーマ
            schemaUri = @"\schema\FGD_DLD_Schema3.0.xsd";
            // The defaults assume the 3.0 FGD schema with the 2009 JPGIS root. The header scan
            // below replaces them for two older spec versions.
            jpsUri = @"\schema\2009\jpsRoot.xsd";
            jpsSchemaUri = "http://www.gsi.go.jp/GIS/jpgis/standardSchemas2.1_2009-05";

            // If the file cannot be read, the defaults stand, and the error surfaces later when
            // XmlReader.Create opens the same path.
            try
            {
                using (StreamReader sr = new StreamReader(filePath, System.Text.Encoding.GetEncoding("Shift_JIS")))
                {
                    char[] buf = new char[10000];
                    // Only the first 10000 characters are searched for a version marker. Both
                    // checks run, so a header containing both markers ends with the 2008-04 paths.
                    sr.ReadBlock(buf, 0, 10000);
                    string header = new string(buf);

                    // ファイルの仕様書のバージョンが2.0(2008-03)の場合
                    if (header.IndexOf("2.0_2008-03") >= 0)
                    {
                        schemaUri = @"\schema\FGD_DLD_Schema.xsd";
                        jpsUri = @"\schema\2008-03\jpsRoot.xsd";
                        jpsSchemaUri = "http://www.gsi.go.jp/GIS/jpgis/standardSchemas2.0_2008-03";
                    }
                    // ファイルの仕様書のバージョンが2.0(2008-04)の場合
                    if (header.IndexOf("2.0_2008-04") >= 0)
                    {
                        schemaUri = @"\schema\FGD_DLD_Schema.xsd";
                        jpsUri = @"\schema\2008\jpsRoot.xsd";
                        jpsSchemaUri = "http://www.gsi.go.jp/GIS/jpgis/standardSchemas2.0_2008-04";
                    }

                    sr.Close();
                }
            }
            catch
            {
            }

        }
        #endregion
    }
}

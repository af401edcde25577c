/*
 * Gathers GML input files whose names start with one of four prefixes, either directly or
 * extracted from zip archives. It records each file's layer name and datum in a shared clsMemory,
 * then runs clsBMapExport over them. A caller sets the output with SetOutputWorkspace and the
 * merge flags, adds inputs with AddFile (optionally screening them first with CheckXmlFile or
 * CheckZipFile), calls Execute, and then disposes the importer. The clsMemory instance carries
 * everything to the exporter, so settings and inputs must be in place before Execute. Dispose
 * removes the extraction folders and releases the COM objects held for the importer's lifetime.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using System.IO;
using System.Xml;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace OBVOZO.ArcGIS.KibanConverter
{
    /// <summary>
    /// One value per recognised file-name prefix: FG-GML-, DKG-GML-, DKGNI-GML- and KKG-GML-, in
    /// that order.
    /// </summary>
    public enum DATA_TYPE { FGD, DKGD, DKGNI, KKGD }

    public class Importer : IDisposable
    {
        /// <summary>
        /// Keeps COM objects that _memory still refers to, such as the output workspace name, alive
        /// until Dispose.
        /// </summary>
        private ComReleaser _comRel = new ComReleaser();
        private bool _isMerge = false;
        private bool _isMergeDEM5m = false;
        /// <summary>
        /// Temporary extraction folders, used only as a set of keys; each one is deleted in
        /// Dispose.
        /// </summary>
        private Dictionary<string, bool> _zipFolder = new Dictionary<string, bool>();
        private clsMemory _memory = new clsMemory();
        private string _geographicCoordinate = "";

        public string GeographicCoordinate
        {
            get { return _geographicCoordinate; }
            set { _geographicCoordinate = value; }
        }

        public Importer()
        {}
        public Importer(IGPMessages message)
        {
            _memory.Message = message;
        }
        ~Importer()
        { }

        public bool IsMerge
        {
            get { return _isMerge; }
            set
            {
                _isMerge = value;
                // The merge choice is also copied into the shared memory so the exporter sees it.
                _memory.outType1Layer = value;
            }
        }
        /// <summary>
        /// Has effect only together with IsMerge, when setSelectFileInfo builds DEM layer names.
        /// </summary>
        public bool IsMergeDEM5m
        {
            get { return _isMergeDEM5m; }
            set { _isMergeDEM5m = value; }
        }

        // 出力先の設定
        public bool SetOutputWorkspace(IDEWorkspace workspace, string path)
        {
            // An empty factory ProgID means no workspace was chosen, so output goes to shapefiles
            // under path with OutDataType 2. Otherwise the given factory is used with OutDataType
            // 1, raised to 3 when the ProgID contains Access and to 4 when it contains Sde; the
            // Sde check runs last. Any exception returns false.
            try
            {
                var workspaceName = new WorkspaceNameClass();
                _comRel.ManageLifetime(workspaceName);
                // 出力先選択なし
                if (string.IsNullOrEmpty(workspace.WorkspaceFactoryProgID))
                {
                    // ファイル出力
                    workspaceName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory.1";
                    workspaceName.PathName = path;
                    _memory.OutPath = path;
                    _memory.OutDataType = 2;
                }
                else
                {
                    workspaceName.WorkspaceFactoryProgID = workspace.WorkspaceFactoryProgID;

                    // Without connection properties the workspace is addressed by path. OutPath
                    // stays null for every target except shapefiles.
                    if (workspace.ConnectionProperties == null)
                    {
                        workspaceName.PathName = path;
                    }
                    else
                    {
                        // PGDB・SDE
                        workspaceName.ConnectionProperties = workspace.ConnectionProperties;
                    }
                    _memory.OutPath = null;
                    _memory.OutDataType = 1;

                    if (workspace.WorkspaceFactoryProgID.IndexOf("Access") >= 0)
                    {
                        _memory.OutDataType = 3;
                    }
                    if (workspace.WorkspaceFactoryProgID.IndexOf("Sde") >= 0)
                    {
                        _memory.OutDataType = 4;
                    }
                }
                // The name object is registered with _comRel, so it stays valid through Execute
                // until this importer is disposed.
                _memory.OutiName = workspaceName as IName;

                return true;
            }
            catch
            { }
            return false;
        }

        /// <summary>
        /// Accepts a file when its upper-cased base name starts with one of the four prefixes and
        /// contains a layer key after position 0. The first key found while enumerating
        /// CheckListValues supplies type and name. Both outputs stay null when the result is false,
        /// including when an exception is swallowed.
        /// </summary>
        public bool CheckXmlFile(string xmlPath, out string type, out string name)
        {
            type = null;
            name = null;
            try
            {
                string file = Path.GetFileNameWithoutExtension(xmlPath).ToUpper();
                if (file.StartsWith("FG-GML-")
                    || file.StartsWith("DKG-GML-")
                    || file.StartsWith("DKGNI-GML-")
                    || file.StartsWith("KKG-GML-"))
                {
                    foreach (KeyValuePair<string, string> layer in Const.CheckListValues)
                    {
                        if (file.IndexOf(layer.Key.ToUpper()) > 0)
                        {
                            type = layer.Key;
                            name = layer.Value;
                            return true;
                        }
                    }
                }
            }
            catch
            { }
            return false;
        }

        public bool CheckZipFile(string zipPath, out string[] fileNames, out string[] types, out string[] names)
        {
            fileNames = null;
            types = null;
            names = null;
            try
            {
                string file = Path.GetFileNameWithoutExtension(zipPath).ToUpper();

                // The archive name may also start with GML_, but entries inside it are considered
                // only when they carry one of the four prefixes.
                if (!(   file.StartsWith("FG-GML-")
                      || file.StartsWith("DKG-GML-")
                      || file.StartsWith("DKGNI-GML-")
                      || file.StartsWith("KKG-GML-")
                      || file.StartsWith("GML_")))
                    return false;
                using (var comRel = new ComReleaser())
                {
                    var archive = new ZipArchiveClass();
                    comRel.ManageLifetime(archive);
                    archive.OpenArchive(zipPath);

                    /////////////////////////////////////////////////////////
                    // チェック
                    var itemNames = archive.GetFileNames();
                    comRel.ManageLifetime(itemNames);
                    itemNames.Reset();

                    // The first pass counts matching entries so the arrays can be sized. An entry
                    // with a recognised prefix but no layer key rejects the whole archive, while
                    // entries with other names are skipped.
                    int count = 0;
                    string itemName;
                    while ((itemName = itemNames.Next()) != null)
                    {
                        file = Path.GetFileNameWithoutExtension(itemName).ToUpper();
                        if (file.StartsWith("FG-GML-")
                            || file.StartsWith("DKG-GML-")
                            || file.StartsWith("KKG-GML-")
                            || file.StartsWith("DKGNI-GML-"))
                        {
                            bool ret = false;
                            foreach (string layer in Const.CheckListValues.Keys)
                            {
                                if (file.IndexOf(layer.ToUpper()) > 0)
                                {
                                    ret = true;
                                    count++;
                                    break;
                                }
                            }
                            if (!ret) return false;
                        }
                    }
                    /////////////////////////////////////////////////////////
                    fileNames = new string[count];
                    types = new string[count];
                    names = new string[count];
                    // The second pass repeats the same enumeration after Reset and fills the
                    // arrays in the same order, so count ends equal to the array length. Each file
                    // name is the archive path joined with the entry name, not an extracted path.
                    itemNames.Reset();
                    count = 0;
                    while ((itemName = itemNames.Next()) != null)
                    {
                        file = Path.GetFileNameWithoutExtension(itemName).ToUpper();
                        if (!(file.StartsWith("FG-GML-")
                            || file.StartsWith("DKG-GML-")
                            || file.StartsWith("KKG-GML-")
                            || file.StartsWith("DKGNI-GML-")))
                            continue;
                        foreach (KeyValuePair<string, string> layer in Const.CheckListValues)
                        {
                            if (file.IndexOf(layer.Key.ToUpper()) > 0)
                            {
                                fileNames[count] = zipPath + "\\" + itemName;
                                types[count] = layer.Key;
                                names[count] = layer.Value;
                                count++;
                                break;
                            }
                        }
                    }
                    return true;
                }
            }
            catch
            { }
            return false;
        }

        /// <summary>
        /// Registers a single file directly, or extracts each entry of a zip into a fresh folder
        /// under the temp path and registers it. Returns the input-file count kept in _memory, or 0
        /// when a nested zip is met.
        /// </summary>
        public int AddFile(string path)
        {
            using (var comRel = new ComReleaser())
            {
                if (Path.GetExtension(path).ToLower() == ".zip")
                {
                    var archive = new ZipArchiveClass();
                    comRel.ManageLifetime(archive);
                    archive.OpenArchive(path);

                    /////////////////////////////////////////////////////////
                    // 抽出
                    var itemNames = archive.GetFileNames();
                    comRel.ManageLifetime(itemNames);
                    var tmpFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString().Replace("-", ""));
                    Directory.CreateDirectory(tmpFolder);
                    // The folder is recorded before extraction so that Dispose removes it even
                    // after an early return or an exception.
                    _zipFolder.Add(tmpFolder, true);

                    itemNames.Reset();
                    string itemName;
                    while ((itemName = itemNames.Next()) != null)
                    {
                        // 圧縮ファイルは未対応
                        if (Path.GetExtension(itemName).ToLower() == ".zip")
                        {
                            _memory.Message.AddError(-1, @"圧縮ファイル内の圧縮ファイル " + itemName + " は処理できません");
                            // Entries extracted and registered before the nested zip stay
                            // registered.
                            return 0;
                        }
                        var itemPath = Path.Combine(tmpFolder, itemName);
                        // An entry whose combined path resolves outside the folder, for example
                        // ..\x.xml, is reported and skipped instead of extracted.
                        if (!isInsideFolder(tmpFolder, itemPath))
                        {
                            _memory.Message.AddError(-1, @"圧縮ファイル内のファイル " + itemName + " は処理できません");
                            continue;
                        }
                        archive.ExtractFile(itemName, tmpFolder);

                        setSelectFileInfo(itemPath);
                    }
                }
                else
                {
                    setSelectFileInfo(path);
                }
            }
            return _memory.inFileCnt;
        }

        /// <summary>
        /// Both paths are made absolute first, which resolves .. segments, and the comparison
        /// ignores case. A separator is appended to the base, so C:\t\ab does not count as
        /// containing C:\t\abc\f.
        /// </summary>
        private static bool isInsideFolder(string folder, string path)
        {
            string basePath = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Prefix checks here are case-sensitive, unlike in the Check methods, and a file with no
        /// known prefix is ignored without a message. The XML is read as a stream with external
        /// resolution disabled. After the Dataset element, at most 100 nodes are scanned for the
        /// first element named by a CheckListValues key and the first srsName naming JGD2011 or
        /// JGD2000. The file is registered once both are known. A missing Dataset, a missing type
        /// element, or a value not found within the limit ends in an error message for the file,
        /// not a thrown exception.
        /// </summary>
        private void setSelectFileInfo(string filePath)
        {
            try
            {
                string fileName = Path.GetFileNameWithoutExtension(filePath);

                if (fileName.StartsWith("FG-GML-"))
                {
                    _memory.currentDataType = DATA_TYPE.FGD;
                }
                else if (fileName.StartsWith("DKG-GML-"))
                {
                    _memory.currentDataType = DATA_TYPE.DKGD;
                }
                else if (fileName.StartsWith("KKG-GML-"))
                {
                    _memory.currentDataType = DATA_TYPE.KKGD;
                }
                else if (fileName.StartsWith("DKGNI-GML-"))
                {
                    _memory.currentDataType = DATA_TYPE.DKGNI;
                }
                else
                {
                    return;
                }

                using (var reader = new XmlTextReader(filePath))
                {
                    reader.XmlResolver = null;

                    bool isFind = reader.ReadToFollowing("Dataset");
                    if (!isFind) throw new Exception();

                    // Looking for all the elements:
                    // 見たいタグを見つけるまで
                    string layerName = null;
                    string infoName = null;
                    string srs = null;
                    int cnt = 0;
                    while (reader.Read())
                    {
                        reader.MoveToContent();
                        if (++cnt > 100) throw new Exception();    // 12行目でdataが見つからない

                        if (reader.NodeType != XmlNodeType.Element) continue;

                        // レイヤー名検索
                        if (layerName == null)
                        {
                            if (!Const.CheckListValues.ContainsKey(reader.LocalName)) continue;
                            layerName = reader.LocalName;
                            infoName = Const.CheckListValues[layerName];
                        }

                        // レイヤー名補足
                        if (layerName == "DEM" || layerName == "DGHM")
                        {
                            // DEM and DGHM files get the trimmed text of the next type element
                            // appended. For a type of 5mメッシュ（標高）, DEM becomes DEM5m標高 after the
                            // replacements below. Once the appended text changes the name, this
                            // block is not entered again.
                            bool isSuccess = reader.ReadToDescendant("type");
                            if (!isSuccess) throw new Exception();

                            layerName = infoName + reader.ReadString().Trim();

                            // 全角記号や DEM5mメッシュ は省く
                            layerName = layerName.Replace("(", "").Replace(")", "").Replace("（", "").Replace("）", "");
                            layerName = layerName.Replace("メッシュ", "");

                            // With both merge flags set, every DEM5m variant collapses into the
                            // single layer DEM5m結合.
                            if (_isMerge && _isMergeDEM5m)
                            {
                                if(layerName.StartsWith("DEM5m"))
                                {
                                    layerName = "DEM5m結合";
                                }
                            }
                        }

                        // 地理座標判定
                        if (srs == null && reader.HasAttributes && reader.MoveToAttribute("srsName"))
                        {
                            // urn:ogc:def:crs:EPSG::6668, Japanese Geodetic Datum 2011 (JGD2011)
                            if (reader.Value.IndexOf("jgd2011.bl") > -1)
                            {
                                srs = "JGD2011";
                            }
                            // urn:ogc:def:crs:EPSG::4612, Japanese Geodetic Datum 2000
                            else if (reader.Value.IndexOf("jgd2000.bl") > -1)
                            {
                                srs = "JGD2000";
                            }
                        }

                        // Registration needs both values. The datum comes from the first srsName
                        // attribute that mentions either datum, and its substring tests are
                        // case-sensitive.
                        if (layerName != null && srs != null)
                        {
                            _memory.setInputFile(filePath, layerName, fileName, srs);
                            break;
                        }
                    }
                }
            }
            catch(Exception)
            { _memory.Message.AddError(-1, "指定されたファイル " + filePath + " が不正です"); }
        }

        /// <summary>
        /// Hands the shared _memory, now holding this cancel tracker, to a new clsBMapExport
        /// together with GeographicCoordinate, and runs it. The result is true whenever
        /// BMapExportMain returns without throwing.
        /// </summary>
        public bool Execute(ITrackCancel TrackCancel)
        {
            _memory.TrackCancel = TrackCancel;
            clsBMapExport BMapExport  = new clsBMapExport();
            BMapExport.m_memory = _memory;
            BMapExport.GeographicCoordinate = _geographicCoordinate;
            BMapExport.BMapExportMain();
            return true;
        }

        public void Dispose()
        {
            // Folders are removed before the COM objects are released. Deletion failures are
            // ignored so that the release still happens.
            foreach (var folder in _zipFolder.Keys)
            {
                try
                { Directory.Delete(folder, true); }
                catch
                { }
            }

            _comRel.Dispose();
        }
    }
}

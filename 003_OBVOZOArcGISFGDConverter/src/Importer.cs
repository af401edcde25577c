/*
 * Gathers input files and an output workspace into one shared clsMemory object, then runs
 * clsBMapExport over them. SetOutputWorkspace records the output target and IsMerge sets a merge
 * flag. CheckXmlFile and CheckZipFile match file names against CheckListValues without opening
 * them. AddFile extracts zip archives into temporary folders and reads each XML header to register
 * the file with its class name. Execute passes the filled memory object to clsBMapExport, and
 * Dispose deletes the temporary folders and releases the COM objects held in _comRel.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using System.Collections.Generic;
using static OBVOZO.ArcGIS.FGDConverter.Const;

namespace OBVOZO.ArcGIS.FGDConverter
{
    /// <summary>
    /// Not thread-safe: every public member reads or changes the single _memory instance, so calls
    /// are expected in sequence on one thread.
    /// </summary>
    public class Importer : IDisposable
    {
        private bool _isMerge;
        public string _geographicCoordinate;

        public string GeographicCoordinate
        {
            get
            {
                return _geographicCoordinate;
            }
            set
            {
                _geographicCoordinate = value;
            }
        }

        /// <summary>
        /// Keeps the WorkspaceName built by SetOutputWorkspace alive until Dispose, because
        /// _memory.OutiName still refers to it after that method returns.
        /// </summary>
        OBVOZO.ArcGIS.FGDConverter.ComReleaser _comRel = new OBVOZO.ArcGIS.FGDConverter.ComReleaser();

        /// <summary>
        /// Keys are the temporary extraction folders made by AddFile; only the keys are used, so
        /// Dispose can delete each folder.
        /// </summary>
        private Dictionary<string, bool> _zipFolder = new Dictionary<string, bool>();
        private clsMemory _memory = new clsMemory();

        public Importer()
        {
        }

        ~Importer()
        {
        }

        public bool IsMerge
        {
            get { return _isMerge; }
            set
            {
                _isMerge = value;
                // The merge flag is also copied into _memory so the exporter, which only sees
                // _memory, picks it up.
                _memory.outType1Layer = value;
            }
        }

        /// <summary>
        /// Builds a workspace name and stores it with an output type code in _memory. The codes are
        /// 2 for shapefile, 1 for other geodatabases, 3 when the factory id contains "Access" and 4
        /// when it contains "Sde". Any exception returns false, and _memory may then be partly
        /// updated.
        /// </summary>
        public bool SetOutputWorkspace(IDEWorkspace workspace, string path)
        {
            try
            {
                IWorkspaceName workspaceName = new WorkspaceName();
                _comRel.ManageLifetime(workspaceName);

                // An empty factory id is treated as a shapefile folder, so the path is both the
                // workspace path and _memory.OutPath.
                if (string.IsNullOrEmpty(workspace.WorkspaceFactoryProgID))
                {
                    // Shapefile
                    workspaceName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory.1";
                    workspaceName.PathName = path;
                    _memory.OutPath = path;
                    _memory.OutDataType = 2;
                }
                else
                {
                    workspaceName.WorkspaceFactoryProgID = workspace.WorkspaceFactoryProgID;
                    // Factories with connection properties get those instead of the path.
                    if (workspace.ConnectionProperties == null)
                    {
                        workspaceName.PathName = path;
                    }
                    else
                    {
                        workspaceName.ConnectionProperties = workspace.ConnectionProperties;
                    }

                    // Geodatabase
                    _memory.OutPath = null;
                    _memory.OutDataType = 1;

                    // Check Access
                    if (workspace.WorkspaceFactoryProgID.IndexOf("Access") >= 0)
                    {
                        _memory.OutDataType = 3;
                    }

                    // Check Sde
                    if (workspace.WorkspaceFactoryProgID.IndexOf("Sde") >= 0)
                    {
                        // This check runs after the "Access" check, so an id containing both
                        // strings ends up as 4; both checks are case-sensitive.
                        _memory.OutDataType = 4;
                    }
                }

                // Stored as IName so the exporter can open the workspace later.
                _memory.OutiName = workspaceName as IName;
                return true;
            }
            catch
            {
                // Nothing to do
            }
            return false;
        }

        /// <summary>
        /// 変換適合性チェック
        /// </summary>
        public bool CheckXmlFile(string xmlPath, out string type, out string name)
        {
            // Both outputs stay null unless a match is found.
            type = null;
            name = null;

            try
            {
                //　ファイル名称は「FG-JPS-（数値関係コード）-**.XML」の書式に従っているか
                string fileName = System.IO.Path.GetFileNameWithoutExtension(xmlPath).ToUpper();
                // Names shorter than seven characters make Substring throw, and the catch below
                // turns that into a false result.
                if (fileName.Substring(0, 7) == "FG-JPS-")
                {
                    foreach (CheckList listValue in CheckListValues)
                    {
                        // The first CheckListValues entry whose upper-cased Type appears after
                        // position 0 wins, so the list order settles overlaps.
                        if (fileName.IndexOf(listValue.Type.ToUpper()) > 0)
                        {
                            type = listValue.Type;
                            name = listValue.Name;
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Checks the names of a zip's entries. Entries not starting with "FG-JPS-" are ignored,
        /// but any that starts with it and matches no type rejects the whole archive. Any
        /// exception, including an entry name under seven characters, also returns false.
        /// </summary>
        public bool CheckZipFile(string zipPath, out string[] fileNames, out string[] types, out string[] names)
        {
            fileNames = null;
            types = null;
            names = null;

            try
            {
                using (ComReleaser comReleaser = new ComReleaser())
                {
                    var zipArchive = new ZipArchive();
                    comReleaser.ManageLifetime(zipArchive);
                    zipArchive.OpenArchive(zipPath);
                    IEnumBSTR enumBSTR = zipArchive.GetFileNames();
                    comReleaser.ManageLifetime(enumBSTR);
                    enumBSTR.Reset();

                    int iCount = 0;
                    string targetXML;
                    // The first pass only counts matches so the three output arrays can be sized
                    // exactly.
                    while ((targetXML = enumBSTR.Next()) != null)
                    {
                        string fileName = System.IO.Path.GetFileNameWithoutExtension(targetXML).ToUpper();
                        if (fileName.Substring(0, 7) == "FG-JPS-")
                        {
                            bool match = false;
                            foreach (CheckList listValue in CheckListValues)
                            {
                                if (fileName.IndexOf(listValue.Type.ToUpper()) > 0)
                                {
                                    match = true;
                                    iCount++;
                                    break;
                                }
                            }
                            // A single unmatched "FG-JPS-" entry fails the check, and the outputs
                            // stay null.
                            if (!match)
                            {
                                return false;
                            }
                        }
                    }

                    fileNames = new string[iCount];
                    types = new string[iCount];
                    names = new string[iCount];

                    // The second pass repeats the same matching, so its count equals the first
                    // pass's count and the arrays are filled with no gaps.
                    enumBSTR.Reset();
                    iCount = 0;
                    while ((targetXML = enumBSTR.Next()) != null)
                    {
                        string fileName = System.IO.Path.GetFileNameWithoutExtension(targetXML).ToUpper();
                        if (fileName.Substring(0, 7) != "FG-JPS-") continue;
                        foreach (CheckList listValue in CheckListValues)
                        {
                            if (fileName.IndexOf(listValue.Type.ToUpper()) > 0)
                            {
                                // This is a display path made from the zip path and the entry
                                // name, not a file that exists on disk.
                                fileNames[iCount] = zipPath + "\\" + targetXML;
                                types[iCount] = listValue.Type;
                                names[iCount] = listValue.Name;
                                iCount++;
                                break;
                            }
                        }
                    }

                    return true;
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Registers one XML file, or every entry of a zip, with _memory. Every extracted entry
        /// that stays inside the temporary folder is read, whether or not its name passed
        /// CheckZipFile.
        /// </summary>
        public void AddFile(string path)
        {
            using (ComReleaser comReleaser = new ComReleaser())
            {
                if ((System.IO.Path.GetExtension(path)).ToLower() == ".zip")
                {
                    var zipArchive = new ZipArchive();
                    comReleaser.ManageLifetime(zipArchive);

                    // ファイルを開く
                    zipArchive.OpenArchive(path);
                    // CheckZipFile時にチェック済み
                    IEnumBSTR enumBSTR = zipArchive.GetFileNames();
                    comReleaser.ManageLifetime(enumBSTR);

                    // 解凍用フォルダを作る
                    string guidFolderPathName = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.Guid.NewGuid().ToString().Replace("-", ""));
                    // The folder name is a fresh GUID with its hyphens removed, so each call gets
                    // its own folder under the temp path.
                    System.IO.Directory.CreateDirectory(guidFolderPathName);
                    // Registered before extraction, so Dispose removes the folder even if a later
                    // step throws.
                    _zipFolder.Add(guidFolderPathName, true);

                    // ファイルを解凍して
                    enumBSTR.Reset();
                    string targetXML;
                    while ((targetXML = enumBSTR.Next()) != null)
                    {
                        // Skips entries whose combined path resolves outside the folder. For
                        // example, with folder C:\Temp\abc, the entry "..\x.xml" resolves to
                        // C:\Temp\x.xml and is never extracted.
                        if (!isInsideFolder(System.IO.Path.Combine(guidFolderPathName, targetXML), guidFolderPathName))
                        {
                            continue;
                        }

                        zipArchive.ExtractFile(targetXML, guidFolderPathName);

                        // 処理対象ファイルをリストに登録していく
                        setSelectFileInfo(System.IO.Path.Combine(guidFolderPathName, targetXML));
                    }
                }
                else
                {
                    // 処理対象ファイルをリストに登録していく
                    setSelectFileInfo(path);
                }
            }
        }

        /// <summary>
        /// The folder gets a trailing separator first, so C:\Temp\abc2\f.xml does not count as
        /// inside C:\Temp\abc. The comparison ignores case.
        /// </summary>
        private static bool isInsideFolder(string path, string folder)
        {
            string basePath = System.IO.Path.GetFullPath(folder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            return System.IO.Path.GetFullPath(path).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Reads up to the first line that trims to "&lt;dataset&gt;". The next line gives the
        /// element name (its first token after "&lt;" is removed) and the line after that gives the
        /// code. Only the first dataset is used, because the loop always breaks after it.
        /// </summary>
        private void setSelectFileInfo(string filePath)
        {
            //各ファイルから図式区分を取得し、予め定義してある処理クラス名（for Select文）の定数と一致するかどうか検討
            using (System.IO.StreamReader sr = new System.IO.StreamReader(filePath))
            {
                string targetLine;
                while ((targetLine = sr.ReadLine()) != null)
                {
                    if (targetLine.Trim() == "<dataset>")
                    {
                        // Hitting end of file right after "<dataset>" registers nothing and adds
                        // no message.
                        targetLine = sr.ReadLine();        // <spatialAttributeType="GM_***">
                        if (targetLine != null)
                        {
                            //処理対象ファイルをリストに登録していく
                            string targetCode = sr.ReadLine();
                            {
                                string trimCode = targetLine.Trim().Replace("<", "");
                                string[] splitData = trimCode.Split(" ".ToCharArray());

                                // The code line has already been read, so the DEM scan below only
                                // consumes lines after it.
                                string className = _memory.getClassName(splitData[0]);
                                if (className != null && className == "DEM区画")
                                {
                                    System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                                    while ((targetLine = sr.ReadLine()) != null)
                                    {
                                        if (targetLine.IndexOf("<type>") > -1)
                                        {
                                            string targetType = targetLine.Trim().Replace("<type>", "");
                                            string targetMesh = targetType.Replace("</type>", "");

                                            // The checks run in order: 5m, 10m, 50m, 250m. For a
                                            // type value of "10m", the first two characters "10"
                                            // fail the 5m test, then "10m" matches and the class
                                            // becomes "DEM区画10m". Anything else becomes "DEM区画??".
                                            if (targetMesh.Substring(0, 2) == "5m")
                                            {
                                                className = "DEM区画" + "5m";
                                                break;
                                            }
                                            else if (targetMesh.Substring(0, 3) == "10m")
                                            {
                                                className = "DEM区画" + "10m";
                                                break;
                                            }
                                            else if (targetMesh.Substring(0, 3) == "50m")
                                            {
                                                className = "DEM区画" + "50m";
                                                break;
                                            }
                                            else if (targetMesh.Substring(0, 4) == "250m")
                                            {
                                                className = "DEM区画" + "250m";
                                                break;
                                            }
                                            else
                                            {
                                                className = "DEM区画" + "??";
                                                break;
                                            }
                                        }
                                    }
                                }

                                // A missing code line is reported through _memory.Message, so
                                // Message has to be set before AddFile reaches this point.
                                if (targetCode == null)
                                {
                                    _memory.Message.AddMessage("指定されたファイル " + filePath + " が不正です");
                                    break;

                                }

                                trimCode = targetCode.Trim();
                                // DEM classes are registered under the refined class name, and
                                // setInputFile can reject them. Other files are registered under
                                // the raw element name.
                                if (className != null && className.Length >= 3 && className.Substring(0, 3) == "DEM")
                                {
                                    if (!_memory.setInputFile(filePath, className, trimCode))
                                    {
                                        break;
                                    }
                                }
                                else
                                {
                                    _memory.setInputFile(filePath, splitData[0], trimCode);
                                }

                            }
                        }
                        // Leaves after the first dataset block, whatever happened inside it.
                        break;

                    }

                }
            }

        }

        /// <summary>
        /// Sets the cancel tracker and message sink on _memory first, since the exporter reads them
        /// from there. The result is always true; errors are not reported through it.
        /// </summary>
        public bool Execute(ITrackCancel TrackCancel, IGPMessages message)
        {
            _memory.TrackCancel = TrackCancel;
            _memory.Message = message;

            clsBMapExport pclsBMapExport = new clsBMapExport();
            pclsBMapExport.m_memory = _memory;
            pclsBMapExport.GeographicCoordinate = _geographicCoordinate;
            pclsBMapExport.BMapExportMain();

            return true;
        }

        /// <summary>
        /// 処理後にTemp\直下に作成したフォルダが残る不具合対応
        /// </summary>
        public void Dispose()
        {
            // Each folder is deleted recursively, and a folder that cannot be deleted is skipped
            // quietly so the rest are still removed.
            foreach (string directory in _zipFolder.Keys)
            {
                //フォルダ削除
                try
                {
                    System.IO.Directory.Delete(directory,true);
                }
                catch
                {
                }
            }

            // Released after the folders are deleted; this ends the workspace name's lifetime, so
            // Execute has to be called before Dispose.
            _comRel.Dispose();
        }
    }
}

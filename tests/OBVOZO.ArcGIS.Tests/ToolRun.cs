/*
 * Test helpers that run a tool through the same entry point as the RunTool program, capturing its
 * text output, and that find test data files, make fresh work folders and open file geodatabases.
 */
using System;
using System.IO;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.Geodatabase;
using OBVOZO.ArcGIS.GPTool;

namespace OBVOZO.ArcGIS.Tests
{
    /// <summary>RunTool と同じ道筋でツールを動かし、出力を返す</summary>
    internal static class ToolRun
    {
        /// <summary>
        /// Returns the exit code from RunTool's Program.Run and hands back everything the tool
        /// wrote to the StringWriter.
        /// </summary>
        public static int Run(out string output, params string[] args)
        {
            StringWriter w = new StringWriter();
            int rc = global::RunTool.Program.Run(new GPFunctionFactory(), args, w);
            output = w.ToString();
            return rc;
        }

        /// <summary>tests/data の下のファイル</summary>
        public static string Data(string relative)
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "tests", "data"))) dir = Path.GetDirectoryName(dir);
            return Path.Combine(dir, "tests", "data", relative);
        }

        /// <summary>テストごとの新しい作業フォルダ</summary>
        public static string NewDir()
        {
            // The "N" format GUID gives each call its own folder, and nothing here deletes it.
            string d = Path.Combine(Path.GetTempPath(), "obvozo-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(d);
            return d;
        }

        public static IFeatureWorkspace OpenGdb(string path)
        {
            return (IFeatureWorkspace)new FileGDBWorkspaceFactoryClass().OpenFromFile(path, 0);
        }
    }
}

// 003 (OBVOZO.ArcGIS.FGDConverter) の呼び出し側の役だけをする例。
//   FGDConverter import <FGD ファイル (.xml か .zip)> <出力ジオデータベース> <まとめるか (true/false)>
//       … Importer: SetOutputWorkspace、IsMerge、GeographicCoordinate (JGD2000)、AddFile、Execute
//   FGDConverter export <ジオデータベース> <フィーチャクラス> <データの型 (RdEdg など)> <出力 XML>
//                       [<スキーマ ("Schema 1.0"/"Schema 3.0")> <データ名> <データ作成年月日> <メタデータID> <メタデータ作成年月日>]
//       … clsBMapWriter: WriterParameter を埋めて BMapWriterMain ("#" と省略は設定しない)
// メッセージはすべて表示し、エラーが報告されたら終了コード 1。
using System;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.FGDConverter;

namespace FGDConverter
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            // UTF-8 without a byte-order mark, so the Japanese usage text and messages print
            // correctly and the output does not start with a BOM.
            Console.OutputEncoding = new System.Text.UTF8Encoding(false);
            // This one collection collects messages from Import or Export and from the exception
            // handler below, so everything reported appears in the single printout at the end.
            IGPMessages messages = new GPMessagesClass();
            // Import needs exactly four arguments. Export needs five to ten: the verb, four
            // required values and up to five optional metadata values. Any other shape prints
            // usage and returns 1.
            if (!(args.Length == 4 && args[0] == "import") && !(args.Length >= 5 && args.Length <= 10 && args[0] == "export"))
            {
                Console.WriteLine("FGDConverter import <FGD ファイル> <出力ジオデータベース> <true/false>");
                Console.WriteLine("FGDConverter export <ジオデータベース> <フィーチャクラス> <データの型> <出力 XML> [<スキーマ> <データ名> <データ作成年月日> <メタデータID> <メタデータ作成年月日>]");
                return 1;
            }
            try
            {
                // bool.Parse accepts only "true" or "false", ignoring case and surrounding
                // whitespace. Other text throws FormatException, which the catch records as an
                // error message.
                if (args[0] == "import") Import(args[1], args[2], bool.Parse(args[3]), messages);
                else Export(args, messages);
            }
            catch (Exception ex) { messages.AddError(-1, ex.ToString()); }
            // Messages print in the order they were added, prefixed by severity; informational
            // ones print without a prefix.
            for (int i = 0; i < messages.Count; i++)
            {
                IGPMessage m = messages.GetMessage(i);
                Console.WriteLine((m.IsError() ? "ERROR: " : m.IsWarning() ? "WARNING: " : "") + m.Description);
            }
            // The exit code depends only on whether an error message was recorded; the value
            // Export returns is not consulted.
            return messages.IsError() ? 1 : 0;
        }

        /// <summary>FGD ファイルをジオデータベースに取り込む</summary>
        public static void Import(string file, string gdb, bool merge, IGPMessages messages)
        {
            // The using block disposes the importer even when Execute throws.
            using (Importer importer = new Importer())
            {
                // The output workspace is passed as a data element whose text value is the
                // geodatabase path, and the same path is also given separately.
                IDEWorkspace workspace = new DEWorkspaceClass();
                ((IGPValue)workspace).SetAsText(gdb);
                importer.SetOutputWorkspace(workspace, gdb);
                importer.IsMerge = merge;
                // Import coordinates are fixed to JGD2000, and no argument changes them.
                importer.GeographicCoordinate = "JGD2000";
                importer.AddFile(file);
                // The new cancel tracker is never signalled, so the run cannot be cancelled from
                // here. Progress and failures go into the caller's message collection.
                importer.Execute(new TrackCancelClass(), messages);
            }
        }

        /// <summary>ファイル ジオデータベースのフィーチャクラスを FGD ファイルに書き出す (フィールド名は取り込みで作られる名前)</summary>
        public static bool Export(string[] args, IGPMessages messages)
        {
            // args[1] is opened only as a file geodatabase. The 0 is the window handle argument.
            IFeatureWorkspace fws = (IFeatureWorkspace)new FileGDBWorkspaceFactoryClass().OpenFromFile(args[1], 0);
            clsBMapWriter writer = new clsBMapWriter();
            // m_memory carries the shared message collection and a cancel tracker to the writer.
            writer.m_memory = new clsMemory();
            writer.m_memory.Message = messages;
            writer.m_memory.TrackCancel = new TrackCancelClass();
            clsBMapWriter.WriterParameter p = new clsBMapWriter.WriterParameter();
            p.featureClassOut = fws.OpenFeatureClass(args[2]);
            p.DataType = args[3];
            p.OutputFile = args[4];
            // Optional positions 5 to 9 map in order to schema, data name, creation date, metadata
            // ID and metadata creation date. For example, "export a.gdb RdEdg_l RdEdg out.xml #
            // Roads" leaves Schema null and sets DataName to "Roads".
            p.Schema = Arg(args, 5);
            p.DataName = Arg(args, 6);
            p.CreateDate = Arg(args, 7);
            p.MetaID = Arg(args, 8);
            p.MetaCreateDate = Arg(args, 9);
            // These attribute field names are fixed here; nothing on the command line overrides
            // them.
            p.IDField = "ID";
            p.UUIDField = "TFID";
            p.ExistenceStart = "LFSPANFR";
            p.ExistenceEnd = "LFSPANTO";
            p.MaintenanceDate = "DEVDATE";
            p.MapLevel = "ORGGILVL";
            p.MetaIDField = "ORGMDID";
            p.GeographicCoordinate = "jgd2000";
            writer.m_parameter = p;
            return writer.BMapWriterMain();
        }

        private static string Arg(string[] args, int i)
        {
            // "#" counts as absent, so a later optional value can be given while earlier ones are
            // skipped. An index past the end also gives null.
            return i < args.Length && args[i] != "#" ? args[i] : null;
        }
    }
}

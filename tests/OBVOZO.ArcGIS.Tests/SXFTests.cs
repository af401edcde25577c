using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.GPTool;
using Xunit;

namespace OBVOZO.ArcGIS.Tests
{
    public class SXFTests
    {
        /// <summary>
        /// SXF 変換器の代用はプロセスの標準出力に書くので、RunTool.exe を子プロセスとして mono で動かし、
        /// 標準出力をそのまま返す (テスト出力フォルダの libOBVOZO.ArcGIS.SXFConverter.so を使う)
        /// </summary>
        private static int RunChild(out string output, params string[] args)
        {
            // RunTool.exe is expected next to the test assembly, in the test output folder.
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RunTool.exe");
            // Each argument, including the executable path, is wrapped in double quotes and joined
            // with spaces, so paths containing spaces stay single arguments.
            ProcessStartInfo si = new ProcessStartInfo("mono", string.Join(" ", new[] { exe }.Concat(args).Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                StandardOutputEncoding = new UTF8Encoding(false),
            };
            // MONO_IOMAP=all lets Mono resolve file paths regardless of letter case and path
            // separator.
            si.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(si))
            {
                // The output is read to the end before WaitForExit, so a child blocked on a full
                // output pipe cannot hang the wait.
                output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return p.ExitCode;
            }
        }

        /// <summary>点フィーチャクラス pts (与えた点) を持つファイル ジオデータベースと、その上のレイヤ ファイル</summary>
        private static string LayerOverPoints(string dir, string name, params double[] xy)
        {
            // Creates <dir>/<name>.gdb and opens it for editing.
            IWorkspaceName wsName = new FileGDBWorkspaceFactoryClass().Create(dir, name + ".gdb", null, 0);
            IFeatureWorkspace ws = (IFeatureWorkspace)((IName)wsName).Open();
            IFieldsEdit fields = new FieldsClass();
            IFieldEdit oid = new FieldClass();
            oid.Name_2 = "OBJECTID";
            oid.Type_2 = esriFieldType.esriFieldTypeOID;
            fields.AddField(oid);
            IGeometryDefEdit gd = new GeometryDefClass();
            gd.GeometryType_2 = esriGeometryType.esriGeometryPoint;
            IFieldEdit shape = new FieldClass();
            shape.Name_2 = "Shape";
            shape.Type_2 = esriFieldType.esriFieldTypeGeometry;
            shape.GeometryDef_2 = gd;
            fields.AddField(shape);
            // The class has only an OID field and a point Shape field.
            IFeatureClass fc = ws.CreateFeatureClass("pts", fields, null, null, esriFeatureType.esriFTSimple, "Shape", "");
            // xy holds x,y pairs: i steps by 2, and each pair becomes one stored point. With no
            // values the class stays empty, which the empty-extent test relies on.
            for (int i = 0; i < xy.Length; i += 2)
            {
                IFeature f = fc.CreateFeature();
                f.Shape = new PointClass { X = xy[i], Y = xy[i + 1] };
                f.Store();
            }
            string lyr = Path.Combine(dir, name + ".lyr");
            ILayerFile lf = new LayerFileClass();
            lf.New(lyr);
            // The layer file holds one feature layer over pts, and its path is what the tool
            // receives as input.
            lf.ReplaceContents(new FeatureLayerClass { Name = "pts", FeatureClass = fc });
            lf.Save();
            return lyr;
        }

        [Fact]
        public void SXFtoGeodatabaseHandsFileDatasetNameAndOptionToConverter()
        {
            string dir = ToolRun.NewDir();
            string sfc = Path.Combine(dir, "plan01.sfc");
            File.WriteAllText(sfc, "x");
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            string gdb = Path.Combine(dir, "out.gdb");

            string output;
            Assert.Equal(0, RunChild(out output, "SXFtoGeodatabase", sfc, gdb, "PARTS"));
            // The feature dataset name is the file name without its extension (plan01.sfc gives
            // plan01), and PARTS maps to option 1.
            Assert.Contains("in_file: " + sfc + "\n  feature_dataset_name: plan01\n  option: 1\n", output);
            Assert.Equal(0, RunChild(out output, "SXFtoGeodatabase", sfc, gdb, "PAPER"));
            Assert.Contains("option: 0\n", output);
        }

        [Fact]
        public void SXFtoGeodatabaseRefusesBadInputNamesAndPlainFolderOutput()
        {
            string dir = ToolRun.NewDir();
            // One name starts with a digit, one has the wrong extension, and one is valid to serve
            // as the input in the folder-output case.
            foreach (string n in new[] { "1plan.sfc", "plan01.txt", "plan01.sfc" }) File.WriteAllText(Path.Combine(dir, n), "x");
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            string gdb = Path.Combine(dir, "out.gdb");
            string output;

            Assert.Equal(1, ToolRun.Run(out output, "SXFtoGeodatabase", Path.Combine(dir, "1plan.sfc"), gdb, "PARTS"));
            Assert.Contains("ERROR: パラメータ 0 (input_file): 数字で始まるファイル名は指定できません。", output);
            Assert.Equal(1, ToolRun.Run(out output, "SXFtoGeodatabase", Path.Combine(dir, "plan01.txt"), gdb, "PARTS"));
            Assert.Contains("ERROR: パラメータ 0 (input_file): SFC,P21以外のファイルが指定されています。", output);
            // A plain directory is used as output to trigger the folder refusal.
            Directory.CreateDirectory(Path.Combine(dir, "plain"));
            Assert.Equal(1, ToolRun.Run(out output, "SXFtoGeodatabase", Path.Combine(dir, "plan01.sfc"), Path.Combine(dir, "plain"), "PARTS"));
            Assert.Contains("ERROR: パラメータ 1 (output_ws): 出力先にフォルダーは指定できません", output);
        }

        /// <summary>ダイアログは同じ入力のまま検証を繰り返す: 二度目の検証でも入力ファイルのエラーが残る</summary>
        [Theory]
        [InlineData("1plan.sfc")]
        [InlineData("plan01.txt")]
        public void SXFtoGeodatabaseKeepsTheInputErrorWhenValidatedAgain(string name)
        {
            string dir = ToolRun.NewDir();
            File.WriteAllText(Path.Combine(dir, name), "x");
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            // This calls the tool object directly, so Validate can be run twice on the same
            // parameter array just as the dialog does.
            IGPFunction tool = new GPFunctionFactory().GetFunction("SXFtoGeodatabase");
            IArray pars = tool.ParameterInfo;
            string[] values = { Path.Combine(dir, name), Path.Combine(dir, "out.gdb"), "PARTS" };
            for (int i = 0; i < values.Length; i++)
            {
                IGPParameterEdit p = (IGPParameterEdit)pars.get_Element(i);
                p.Value = p.DataType.CreateValue(values[i]);
            }
            // The first message has to be an error on both passes; the second call proves the
            // first pass does not clear the input error.
            Assert.True(tool.Validate(pars, true, null).GetMessage(0).IsError());
            Assert.True(tool.Validate(pars, true, null).GetMessage(0).IsError());
        }

        [Fact]
        public void ExporttoSXFHandsLayerExtentOutputAndCodesToConverter()
        {
            string dir = ToolRun.NewDir();
            // Points (100.5, 200) and (150, 260.25) give the layer extent xmin 100.5, xmax 150,
            // ymin 200, ymax 260.25.
            string lyr = LayerOverPoints(dir, "src", 100.5, 200, 150, 260.25);
            string output;

            // 範囲なし: レイヤの範囲、P21 は出力パスに .p21
            Assert.Equal(0, RunChild(out output, "ExporttoSXF", lyr, "#", Path.Combine(dir, "out"), "P21", "A3", "LAND"));
            Assert.Contains("in_layer: " + lyr + "\n  extent: xmin=100.500000 xmax=150.000000 ymin=200.000000 ymax=260.250000\n  out_file: "
                + Path.Combine(dir, "out.p21") + "\n  out_type: 1\n  paper_type: 3\n  paper_dir: 1\n", output);
            // 範囲を与えると、その範囲。SFC は .sfc
            Assert.Equal(0, RunChild(out output, "ExporttoSXF", lyr, "0 0 1000 500", Path.Combine(dir, "out"), "SFC", "A3", "LAND"));
            Assert.Contains("extent: xmin=0.000000 xmax=1000.000000 ymin=0.000000 ymax=500.000000\n  out_file: "
                + Path.Combine(dir, "out.sfc") + "\n  out_type: 2\n", output);
        }

        [Fact]
        public void ExporttoSXFWithEmptyLayerExtentFails()
        {
            string dir = ToolRun.NewDir();
            // No coordinates are given, so the layer is empty and has no extent for the tool to
            // fall back on.
            string lyr = LayerOverPoints(dir, "empty");
            string output;
            // This runs in process rather than as a child, because the failure is reported before
            // any converter output.
            Assert.Equal(1, ToolRun.Run(out output, "ExporttoSXF", lyr, "#", Path.Combine(dir, "out"), "P21", "A3", "LAND"));
            Assert.Contains("ERROR: 出力範囲を取得できません", output);
        }
    }
}

/*
 * Tests for the ImportMOJ tool, which writes six datasets named <prefix>_<type>_法14条第1項地図 into a
 * file geodatabase. The first test drives the tool object by hand through parameter values,
 * UpdateParameters, InternalValidate, UpdateMessages and Execute, so that it can read the
 * output-names parameter afterwards; the others go through ToolRun.Run. The checks cover
 * attributes, swapped X/Y coordinates, sheet corners and dates, the sheet-to-parcel link table,
 * merged runs that prefix IDs with a file number, reruns that replace earlier contents rather than
 * appending, and validation errors that leave the workspace empty.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.GPTool;
using Xunit;

namespace OBVOZO.ArcGIS.Tests
{
    public class MOJTests
    {
        // 出力名は 出力データ名_種類_地図種類 (地図種類の記号は '_')
        private const string Kind = "_法14条第1項地図";

        [Fact]
        public void ImportMOJWritesTheMapIntoAFileGeodatabase()
        {
            string gdb = NewGdb();
            // RunTool と同じ道筋 (ParameterInfo → 値 → 検証 → Execute)。出力パラメータを読むためにここで辿る
            IGPFunction2 tool = (IGPFunction2)new GPFunctionFactory().GetFunction("ImportMOJ");
            // The values are assigned positionally: input file, output workspace and output prefix
            // fill parameters 0 to 2.
            IArray pars = tool.ParameterInfo;
            string[] values = { ToolRun.Data("moj/13101_0001.xml"), gdb, "kasumi" };
            for (int i = 0; i < values.Length; i++)
            {
                IGPParameterEdit p = (IGPParameterEdit)pars.get_Element(i);
                // CreateValue parses each string with the parameter's own data type, just as a
                // text argument would be parsed.
                p.Value = p.DataType.CreateValue(values[i]);
            }
            // The order matters: UpdateParameters must run before internal validation, and
            // UpdateMessages then adds the tool's own checks to the same message object.
            tool.UpdateParameters(pars, null);
            IGPMessages validation = new GPUtilitiesClass().InternalValidate(pars, pars, true, false, null);
            tool.UpdateMessages(pars, null, validation);
            Assert.False(validation.IsError());
            IGPMessages messages = new GPMessagesClass();
            tool.Execute(pars, new TrackCancelClass(), null, messages);
            // On failure the last message's description becomes the assertion text.
            Assert.False(messages.IsError(), messages.IsError() ? messages.GetMessage(messages.Count - 1).Description : "");

            // Parameter 4 is the derived output, a value table with one row per dataset name;
            // column 0 holds the name.
            IGPValueTable outNames = (IGPValueTable)((IGPParameter)pars.get_Element(4)).Value;
            List<string> names = new List<string>();
            for (int i = 0; i < outNames.RecordCount; i++) names.Add(outNames.GetValue(i, 0).GetAsText());
            // Worked name: prefix kasumi and type 筆 give kasumi_筆_法14条第1項地図; the six names must
            // appear in exactly this order.
            Assert.Equal(new[] { "筆界点", "基準点", "筆界線", "図郭", "図郭筆", "筆" }.Select(n => "kasumi_" + n + Kind), names);

            IFeatureWorkspace fws = ToolRun.OpenGdb(gdb);
            // 筆: 属性と面 (ファイルの X は地図の Y)
            IFeatureClass fc = fws.OpenFeatureClass("kasumi_筆" + Kind);
            Assert.Equal(2451, ((IGeoDataset)fc).SpatialReference.FactoryCode);
            List<IRow> rows = Rows((ITable)fc);
            Assert.Equal(2, rows.Count);
            Assert.Equal("H1", rows[0].get_Value(fc.FindField("BoundaryId")));
            Assert.Equal("1-1", rows[0].get_Value(fc.FindField("LotNumber")));
            Assert.Equal("001", rows[0].get_Value(fc.FindField("SectionCode1")));
            Assert.Equal("霞が関", rows[0].get_Value(fc.FindField("SectionName1")));
            Assert.Equal("13101", rows[0].get_Value(fc.FindField("CityCode")));
            Assert.Equal("公共座標9系", rows[0].get_Value(fc.FindField("Coordinate")));
            Assert.Equal("1-2", rows[1].get_Value(fc.FindField("LotNumber")));
            // Area is checked to 6 decimal places, so small floating-point error in the ring does
            // not fail the test.
            Assert.Equal(400.0, ((IArea)((IFeature)rows[1]).Shape).Area, 6);
            IPointCollection pc = (IPointCollection)((IFeature)rows[0]).Shape;
            Assert.Equal(-8000.0, pc.get_Point(0).X);
            Assert.Equal(-36000.0, pc.get_Point(0).Y);
            // Point 2 lies 20 units off point 0 on both axes, diagonally opposite it.
            Assert.Equal(-7980.0, pc.get_Point(2).X);
            Assert.Equal(-36020.0, pc.get_Point(2).Y);

            // 筆界点・基準点・筆界線
            fc = fws.OpenFeatureClass("kasumi_筆界点" + Kind);
            rows = Rows((ITable)fc);
            Assert.Equal(3, rows.Count);
            Assert.Equal("5", rows[2].get_Value(fc.FindField("PointId")));
            Assert.Equal("石杭", rows[2].get_Value(fc.FindField("PointType")));
            IPoint pt = (IPoint)((IFeature)rows[2]).Shape;
            Assert.Equal(-7960.0, pt.X);
            Assert.Equal(-36000.0, pt.Y);
            fc = fws.OpenFeatureClass("kasumi_基準点" + Kind);
            rows = Rows((ITable)fc);
            Assert.Equal("T-1", Assert.Single(rows).get_Value(fc.FindField("PointName")));
            Assert.Equal("4級基準点", rows[0].get_Value(fc.FindField("PointType")));
            pt = (IPoint)((IFeature)rows[0]).Shape;
            Assert.Equal(-8010.0, pt.X);
            Assert.Equal(-35990.0, pt.Y);
            fc = fws.OpenFeatureClass("kasumi_筆界線" + Kind);
            Assert.Equal(esriGeometryType.esriGeometryPolyline, fc.ShapeType);
            rows = Rows((ITable)fc);
            Assert.Equal(2, rows.Count);
            Assert.Equal("破線", rows[1].get_Value(fc.FindField("LineType")));
            pc = (IPointCollection)((IFeature)rows[1]).Shape;
            Assert.Equal(2, pc.PointCount);
            Assert.Equal(-7960.0, pc.get_Point(1).X);
            Assert.Equal(-36000.0, pc.get_Point(1).Y);

            // 図郭: 四隅 (左下から)、属性、日付、分割図葉の履歴
            fc = fws.OpenFeatureClass("kasumi_図郭" + Kind);
            IRow r = Assert.Single(Rows((ITable)fc));
            Assert.Equal("A-1", r.get_Value(fc.FindField("MapId")));
            Assert.Equal(500, Convert.ToInt32(r.get_Value(fc.FindField("Scale"))));
            // CreateDate is compared as a DateTime, so the field is expected to be a date field,
            // not text.
            Assert.Equal(new DateTime(2001, 4, 1), r.get_Value(fc.FindField("CreateDate")));
            Assert.Equal("2000/10,2001/2", r.get_Value(fc.FindField("History")));
            IEnvelope env = ((IFeature)r).Shape.Envelope;
            // Envelope order is XMin, YMin, XMax, YMax: a 200 by 200 sheet around (-8000, -36000).
            Assert.Equal(new[] { -8100.0, -36100.0, -7900.0, -35900.0 }, new[] { env.XMin, env.YMin, env.XMax, env.YMax });

            // 図郭筆: 筆参照ごとに 1 行
            ITable tbl = fws.OpenTable("kasumi_図郭筆" + Kind);
            rows = Rows(tbl);
            // Each pair joins a sheet MapRefId with a parcel BoundaryRefId; sheet A-1 references
            // H1 and H2, so there are two rows.
            Assert.Equal(new[] { "A-1 H1", "A-1 H2" }, rows.ConvertAll(x => x.get_Value(tbl.FindField("MapRefId")) + " " + x.get_Value(tbl.FindField("BoundaryRefId"))));
        }

        [Fact]
        public void CombinedFilesAppendIntoOneSetAndARerunRefillsIt()
        {
            string gdb = NewGdb();
            string files = ToolRun.Data("moj/13101_0001.xml") + ";" + ToolRun.Data("moj/13101_0002.xml");
            // The identical merged run is done twice; the counts below prove the second run
            // emptied the datasets before refilling them instead of doubling them.
            for (int run = 0; run < 2; run++)
            {
                string output;
                // The fourth argument "true" turns on merging of the listed files into one set of
                // datasets.
                int rc = ToolRun.Run(out output, "ImportMOJ", files, gdb, "kasumi", "true");
                Assert.True(rc == 0, output);
            }
            IFeatureWorkspace fws = ToolRun.OpenGdb(gdb);
            // 結合では ID に ファイル番号_ が付く。2 回目の実行は同じ名前を空にしてから書く
            IFeatureClass fc = fws.OpenFeatureClass("kasumi_筆" + Kind);
            List<IRow> rows = Rows((ITable)fc);
            // Worked prefix: H1 from file 1 becomes 1_H1, and H1 from file 2 becomes 2_H1, so
            // equal IDs in different files stay distinct.
            Assert.Equal(new[] { "1_H1 1-1", "1_H2 1-2", "2_H1 2-1" }, rows.ConvertAll(x => x.get_Value(fc.FindField("BoundaryId")) + " " + x.get_Value(fc.FindField("LotNumber"))));
            Assert.Equal(-7880.0, ((IPointCollection)((IFeature)rows[2]).Shape).get_Point(0).X);
            ITable tbl = fws.OpenTable("kasumi_図郭筆" + Kind);
            Assert.Equal(new[] { "1_A-1 1_H1", "1_A-1 1_H2", "2_A-2 2_H1" }, Rows(tbl).ConvertAll(x => x.get_Value(tbl.FindField("MapRefId")) + " " + x.get_Value(tbl.FindField("BoundaryRefId"))));
            // Four boundary points across both files after two runs confirms again that nothing is
            // duplicated.
            Assert.Equal(4, Rows((ITable)fws.OpenFeatureClass("kasumi_筆界点" + Kind)).Count);
            Assert.Single(Rows((ITable)fws.OpenFeatureClass("kasumi_基準点" + Kind)));
        }

        [Fact]
        public void ValidationErrorsStopTheTool()
        {
            string dir = ToolRun.NewDir();
            string one = ToolRun.Data("moj/13101_0001.xml");
            string zone10 = Path.Combine(dir, "zone10.xml");
            // The second file is copied with its coordinate system changed to zone 10, so the two
            // merged inputs disagree.
            File.WriteAllText(zone10, File.ReadAllText(ToolRun.Data("moj/13101_0002.xml")).Replace("公共座標9系", "公共座標10系"));
            string gdb = NewGdb();
            // A personal geodatabase for the last check is created up front in the same directory.
            new AccessWorkspaceFactoryClass().Create(dir, "out.mdb", null, 0);
            string output;

            // 結合する 2 ファイルの座標系が異なる
            Assert.Equal(1, ToolRun.Run(out output, "ImportMOJ", one + ";" + zone10, gdb, "kasumi", "true"));
            Assert.Contains("ERROR: パラメータ 3 (chk_cmb): 異なる座標系を持つ複数のファイルが入力されています", output);
            // 出力データ名の先頭が数字
            Assert.Equal(1, ToolRun.Run(out output, "ImportMOJ", one, gdb, "1kasumi"));
            Assert.Contains("ERROR: パラメータ 2 (output_pfx): 「出力データ名」の先頭文字に数字が使用されています", output);
            // Both failed runs targeted gdb, and it still holds no dataset of any kind.
            Assert.Null(((IWorkspace)ToolRun.OpenGdb(gdb)).get_Datasets(esriDatasetType.esriDTAny).Next());
            // パーソナル ジオデータベース
            string mdb = Path.Combine(dir, "out.mdb");
            Assert.Equal(1, ToolRun.Run(out output, "ImportMOJ", one, mdb, "kasumi"));
            // The message ends with the rejected workspace path appended after the colon.
            Assert.Contains("ERROR: パラメータ 1 (output_ws): パーソナルジオデータベースには出力できません:" + mdb, output);
            Assert.Null(((IWorkspace)new AccessWorkspaceFactoryClass().OpenFromFile(mdb, 0)).get_Datasets(esriDatasetType.esriDTAny).Next());
        }

        /// <summary>空のファイル ジオデータベースを作る</summary>
        private static string NewGdb()
        {
            // A fresh directory per call keeps every test's out.gdb separate.
            string dir = ToolRun.NewDir();
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            return Path.Combine(dir, "out.gdb");
        }

        private static List<IRow> Rows(ITable tbl)
        {
            List<IRow> rows = new List<IRow>();
            // A null filter returns every row, and recycling false gives each IRow its own object
            // so the collected list stays valid.
            ICursor c = tbl.Search(null, false);
            for (IRow r = c.NextRow(); r != null; r = c.NextRow()) rows.Add(r);
            return rows;
        }
    }
}

/*
 * Runs the DMtoGeodatabase and CheckDM tools through ToolRun.Run on the sample DM files, then
 * checks what they produce: feature classes named from the map ID and record kind, their vertices
 * and attributes, and the layer, report and workspace files. Parameters are passed by position,
 * and "#" leaves a parameter at its default. The helpers Features, Value and Points reduce output
 * features to plain values that Assert.Equal can compare. The last four tests skip the tools:
 * WriteDM writes a few raw records to a Shift_JIS file, and clsDM reads it through the sequence
 * OpenRead, ReadLine(true), ReadDataType, ReadData, CloseRead.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.GPTool;
using Xunit;

namespace OBVOZO.ArcGIS.Tests
{
    public class DMTests
    {
        /// <summary>
        /// Both paths are resolved once and shared by every test, which only read these files.
        /// </summary>
        private static readonly string Sample1 = ToolRun.Data("dm/sample1.dm");
        private static readonly string Sample2 = ToolRun.Data("dm/sample2.dm");

        /// <summary>フィーチャクラスの全フィーチャ</summary>
        private static List<IFeature> Features(IFeatureWorkspace ws, string name)
        {
            List<IFeature> list = new List<IFeature>();
            // A null filter returns every row, and recycling is off so each returned IFeature
            // stays a distinct object after the next NextFeature call; the list depends on that.
            IFeatureCursor c = ws.OpenFeatureClass(name).Search(null, false);
            for (IFeature f = c.NextFeature(); f != null; f = c.NextFeature()) list.Add(f);
            return list;
        }

        private static object Value(IFeature f, string field)
        {
            return f.get_Value(f.Fields.FindField(field));
        }

        /// <summary>形状の頂点 (x, y, z; Z を持たなければ x, y)</summary>
        private static double[][] Points(IGeometry g)
        {
            IPointCollection pc = g as IPointCollection;
            // A point geometry has no point collection, so it becomes a one-element sequence;
            // other shapes give their vertices in order, and a closed ring repeats its first
            // vertex at the end.
            IEnumerable<IPoint> pts = pc == null ? new[] { (IPoint)g } : Enumerable.Range(0, pc.PointCount).Select(i => pc.get_Point(i));
            // The Z flag of the geometry sets the array length, 2 or 3, so a comparison also
            // checks whether the class has Z.
            bool z = ((IZAware)g).ZAware;
            return pts.Select(p => z ? new[] { p.X, p.Y, p.Z } : new[] { p.X, p.Y }).ToArray();
        }

        /// <summary>DM の行 (clsDM が読む 1 行) を並べたファイル</summary>
        private static string WriteDM(params string[] lines)
        {
            string path = Path.Combine(ToolRun.NewDir(), "t.dm");
            // Every line, the last one included, ends in CRLF.
            File.WriteAllText(path, string.Join("\r\n", lines) + "\r\n", Encoding.GetEncoding("shift_jis"));
            return path;
        }

        [Fact]
        public void DMtoGeodatabaseWritesEachFilesClassesAndLayerFiles()
        {
            // This test creates only the folder, while the other tests create the workspace
            // through a factory.
            string dir = ToolRun.NewDir();
            // README のとおり、出力先は先に作った空の out.gdb フォルダ
            string gdb = Path.Combine(dir, "out.gdb");
            Directory.CreateDirectory(gdb);
            string lyr = Path.Combine(dir, "lyr");
            Directory.CreateDirectory(lyr);
            string output;

            // 測地系・系番号・文字コードは検証が先頭ファイルから埋める。結合しない
            Assert.Equal(0, ToolRun.Run(out output, "DMtoGeodatabase", Sample1 + ";" + Sample2, "#", "#", "#", gdb, "#", "false", "true", lyr));
            IFeatureWorkspace ws = ToolRun.OpenGdb(gdb);
            // Each file gets a feature dataset named "dm" plus its map ID. 2451 is the EPSG code
            // of JGD2000 plane rectangular zone IX, which is the datum and zone that Validate
            // reads from sample1 in a test below.
            Assert.Equal(2451, ((IGeoDataset)ws.OpenFeatureDataset("dm09LD3521")).SpatialReference.FactoryCode);

            // sample1: 2次元、単位 mm、原点 (X -36000, Y -8000)
            IFeature m = Features(ws, "dm09LD3521_M").Single();
            Assert.Equal("09LD3521", Value(m, "MID"));
            Assert.Equal("テスト図郭１", Value(m, "TITLE"));
            IFeature e1 = Features(ws, "dm09LD3521_E1").Single();
            Assert.Equal(41, System.Convert.ToInt32(Value(e1, "LAYER")));
            // The geometry x holds the file's Y and the geometry y holds its X. For example, -7900
            // = -8000 + 100 and -35900 = -36000 + 100, each taken from the origin in the comment
            // above. The five vertices close back on the first.
            Assert.Equal(new[] { new[] { -7900.0, -35900 }, new[] { -7900.0, -35880 }, new[] { -7880.0, -35880 }, new[] { -7880.0, -35900 }, new[] { -7900.0, -35900 } },
                Points(e1.Shape));
            Assert.Equal(esriGeometryType.esriGeometryPolyline, ws.OpenFeatureClass("dm09LD3521_E2").ShapeType);
            IFeature e5 = Features(ws, "dm09LD3521_E5").Single();
            // VALUE is kept as text with both decimals, "12.50", not as a number.
            Assert.Equal("12.50", Value(e5, "VALUE"));
            Assert.Equal(new[] { new[] { -7800.0, -35850 } }, Points(e5.Shape));
            IFeatureClass anno = ws.OpenFeatureClass("dm09LD3521_E7");
            // E7 records become an annotation class, and their text goes into TextString.
            Assert.Equal(esriFeatureType.esriFTAnnotation, anno.FeatureType);
            Assert.Equal("テスト町", Value(Features(ws, "dm09LD3521_E7").Single(), "TextString"));
            // 縁取り (既定でオン) は注記の記号のマスクになる
            Assert.Contains("\"MaskSize\": 1.0", File.ReadAllText(Path.Combine(gdb, "workspace.json")));

            // sample2: 3次元、単位 cm
            IFeature e5z = Features(ws, "dm09LD3522_E5").Single();
            // Z values come through as written, for example 12.34.
            Assert.Equal(new[] { new[] { -7940.0, -35650, 12.34 } }, Points(e5z.Shape));
            Assert.Equal(new[] { -7990.0, -35690, 10 }, Points(Features(ws, "dm09LD3522_E1").Single().Shape)[0]);
            IFeature e7 = Features(ws, "dm09LD3522_E7").Single();
            Assert.Equal("サンプル橋", Value(e7, "TextString"));
            // The vertical-writing flag becomes symbol 2, and the rotation is stored in degrees;
            // the comparison is exact to 9 decimal places.
            Assert.Equal(2, System.Convert.ToInt32(Value(e7, "SymbolID")));   // 縦書き
            Assert.Equal(30.0, (double)Value(e7, "Angle"), 9);                  // 回転 (度)

            // レイヤ ファイル: 種類ごとにクラスを指し、グループはファイルごと
            Assert.Contains("\"dm09LD3522_E1\"", File.ReadAllText(Path.Combine(lyr, "dm09LD3522_E1.lyr")));
            // The group layer file for a map ID lists every class made from that file.
            string grp = File.ReadAllText(Path.Combine(lyr, "dm09LD3521.lyr"));
            foreach (string t in new[] { "M", "E1", "E2", "E5", "E7" }) Assert.Contains("\"dm09LD3521_" + t + "\"", grp);
        }

        [Fact]
        public void DMtoGeodatabaseCombinedAppendsToFirstFilesClassesInPersonalGdb()
        {
            string dir = ToolRun.NewDir();
            // A personal geodatabase (.mdb) is created first, so the tool writes into an existing
            // workspace.
            new AccessWorkspaceFactoryClass().Create(dir, "out.mdb", null, 0);
            string mdb = Path.Combine(dir, "out.mdb");
            string output;

            // Datum, zone and encoding are given explicitly here, with output name "dmall" and
            // combining set to "true".
            Assert.Equal(0, ToolRun.Run(out output, "DMtoGeodatabase", Sample1 + ";" + Sample2, "JGD2000", "9", "SJIS", mdb, "dmall", "true"));
            IFeatureWorkspace ws = (IFeatureWorkspace)new AccessWorkspaceFactoryClass().OpenFromFile(mdb, 0);
            // When combining, no per-file feature dataset is created.
            Assert.False(((IWorkspace2)ws).get_NameExists(esriDatasetType.esriDTFeatureDataset, "dm09LD3521"));
            // Features from both files are appended in input order, and MID tells which file each
            // came from.
            Assert.Equal(new object[] { "09LD3521", "09LD3522" }, Features(ws, "dmall_E5").Select(f => Value(f, "MID")));
            // 3次元の記録がどちらかのファイルにあれば、その種類のクラスは Z を持つ
            List<IFeature> e1 = Features(ws, "dmall_E1");
            // Sample1 is 2D, so its E1 vertices get Z 0 once the combined class has Z because of
            // sample2.
            Assert.Equal(new[] { -7900.0, -35900, 0 }, Points(e1[0].Shape)[0]);
            Assert.Equal(new[] { -7990.0, -35690, 10 }, Points(e1[1].Shape)[0]);
            Assert.Equal(new object[] { "テスト町", "サンプル橋" }, Features(ws, "dmall_E7").Select(f => Value(f, "TextString")));
        }

        [Fact]
        public void DMtoGeodatabaseValidateFillsDatumZoneNameAndEncodingFromFile()
        {
            // This calls Validate directly on the tool's parameter array, without ToolRun, to
            // check how it fills the empty parameters.
            IGPFunction tool = new GPFunctionFactory().GetFunction("DMtoGeodatabase");
            IArray p = tool.ParameterInfo;
            IGPParameterEdit files = (IGPParameterEdit)p.get_Element(0);
            files.Value = files.DataType.CreateValue(Sample1);
            tool.Validate(p, true, null);
            // Validate fills parameters 1, 2, 3 and 5 (datum, zone, encoding, output name) from
            // the file set in parameter 0, and the name is "dm" plus the map ID; parameter 4, the
            // workspace, is not checked.
            Assert.Equal(new[] { "JGD2000", "9", "SJIS", "dm09LD3521" },
                new[] { 1, 2, 3, 5 }.Select(i => ((IGPParameter)p.get_Element(i)).Value.GetAsText()));
        }

        [Fact]
        public void DMtoGeodatabaseRejectsNameStartingWithDigitAndCombineWithoutName()
        {
            string dir = ToolRun.NewDir();
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            string gdb = Path.Combine(dir, "out.gdb");
            string output;

            // An output name starting with a digit fails with exit code 1 and the message below.
            Assert.Equal(1, ToolRun.Run(out output, "DMtoGeodatabase", Sample1, "#", "#", "#", gdb, "1dm"));
            Assert.Contains("「出力データ名」の先頭文字に数字が使用されています", output);
            Assert.Equal(1, ToolRun.Run(out output, "DMtoGeodatabase", Sample1 + ";" + Sample2, "#", "#", "#", gdb, "#", "true"));
            Assert.Contains("「結合して出力」する場合は「出力データ名」が必要です", output);
            // Neither failed run wrote anything with a map ID into the workspace.
            Assert.DoesNotContain("09LD", File.ReadAllText(Path.Combine(gdb, "workspace.json")));
        }

        [Fact]
        public void CheckDMWritesEachFileInItsEncodingAndDimensionColumn()
        {
            string dir = ToolRun.NewDir();
            // sample1 の漢字を 7ビットの JIS (エスケープ シーケンスなし) にしたもの
            string text = File.ReadAllText(Sample1, Encoding.GetEncoding("shift_jis"));
            Encoding latin1 = Encoding.GetEncoding(28591);
            // The text is encoded as ISO-2022-JP, and its escape sequences are removed through
            // Latin-1, which maps each byte to one char and back. What remains is 7-bit JIS bytes
            // with no escape sequences.
            string jis = latin1.GetString(Encoding.GetEncoding("iso-2022-jp").GetBytes(text)).Replace("\x1b$B", "").Replace("\x1b(B", "");
            string jisFile = Path.Combine(dir, "jis.dm");
            File.WriteAllBytes(jisFile, latin1.GetBytes(jis));
            string output;

            // The fourth parameter is the folder where the two report files are written.
            Assert.Equal(0, ToolRun.Run(out output, "CheckDM", Sample1 + ";" + Sample2 + ";" + jisFile, "#", "#", dir));
            // Each report lists the inputs in order with an ObjectID, and each path is quoted in
            // the column of its encoding or dimension while the other column stays empty. The JIS
            // file comes from sample1, so it is 2D.
            Assert.Equal(new[] { "ObjectID,SJIS,JIS", "1,\"" + Sample1 + "\",", "2,\"" + Sample2 + "\",", "3,,\"" + jisFile + "\"" },
                File.ReadAllLines(Path.Combine(dir, "文字コード.txt")));
            Assert.Equal(new[] { "ObjectID,CrdKbn_2D,CrdKbn_3D", "1,\"" + Sample1 + "\",", "2,,\"" + Sample2 + "\"", "3,\"" + jisFile + "\"," },
                File.ReadAllLines(Path.Combine(dir, "座標区分.txt")));
        }

        // 三角網記録: 三角形 1 つ、頂点は X, Y, Z 各 7 桁
        private const string T1 = "T 72 1         6 1 1     1     1";
        /// <summary>
        /// Nine 7-character fields: vertices 1 to 3, each given as X, Y, Z.
        /// </summary>
        private const string TVertices = "      1      2      3      4      5      6      7      8      9";

        [Fact]
        public void TRecordVerticesAreSevenDigitsEach()
        {
            clsDM dm = new clsDM();
            dm.OpenRead(WriteDM(T1, TVertices));
            dm.ReadLine(true);
            // ReadData returns 1 for a record it read in full.
            Assert.Equal(1, dm.ReadData(dm.ReadDataType()));
            clsDMPoly tri = dm.m_T.lstPoly.Single();
            // Each vertex is read as three fields in X, Y, Z order, so 1 to 9 come back in file
            // order.
            Assert.Equal(new[] { 1.0, 2, 3, 4, 5, 6, 7, 8, 9 }, Enumerable.Range(0, 3).SelectMany(i => new[] { tri.GetX(i), tri.GetY(i), tri.GetZ(i) }));
            dm.CloseRead();
        }

        [Fact]
        public void SecondTRecordHoldsOnlyItsOwnTriangles()
        {
            clsDM dm = new clsDM();
            dm.OpenRead(WriteDM(T1, TVertices, T1, TVertices));
            for (int i = 0; i < 2; i++)
            {
                dm.ReadLine(true);
                dm.ReadData(dm.ReadDataType());
            }
            // After the second T record the list holds one triangle, not two, so the record does
            // not add to the previous one.
            Assert.Equal(3, dm.m_T.lstPoly.Single().PCnt);
            dm.CloseRead();
        }

        [Fact]
        public void E8AttributeLinesAreReadWithTheirRecord()
        {
            clsDM dm = new clsDM();
            // 属性フォーマット A5I3、データ 1 行の後に点記録
            dm.OpenRead(WriteDM("E881 1         3 1 12  0  0   1   1                       A5I3   2301              1", "E1ABC123",
                "E57311         4 1 12  0  0   1   1                 1.00         2301              1", "     10     20"));
            dm.ReadLine(true);
            Assert.Equal(1, dm.ReadData(dm.ReadDataType()));
            // The A5I3 format splits "E1ABC123" into 5 characters, "E1ABC", and 3, "123".
            Assert.Equal(new[] { "E1ABC", "123" }, dm.m_E8.lstDatStr);
            dm.ReadLine(true);
            // The next ReadLine gives the E5 header, so ReadData consumed the attribute line
            // together with the E8 record.
            Assert.Equal("E5", dm.ReadDataType());
            dm.CloseRead();

            // 最後の属性が空で、行末の空白が落ちたデータ行
            dm.OpenRead(WriteDM("E881 1         3 1 12  0  0   1   1                       A5I3   2301              1", "E1ABC"));
            dm.ReadLine(true);
            Assert.Equal(1, dm.ReadData(dm.ReadDataType()));
            // A data line shorter than the format leaves the last attribute as an empty string.
            Assert.Equal(new[] { "E1ABC", "" }, dm.m_E8.lstDatStr);
            dm.CloseRead();
        }

        [Fact]
        public void GridValuesStartAtTheFirstColumn()
        {
            clsDM dm = new clsDM();
            // 格子点 3 x 1
            dm.OpenRead(WriteDM("G 71 1         5 1   3   1   1     10     10      0      02301", "      1      2      3"));
            dm.ReadLine(true);
            Assert.Equal(1, dm.ReadData(dm.ReadDataType()));
            // Each value is 7 characters wide, starting at column 1: "      1" gives 1.
            Assert.Equal(new[] { 1.0, 2, 3 }, dm.m_G.aryZ.Cast<double>());
            dm.CloseRead();
        }
    }
}

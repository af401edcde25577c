/*
 * End-to-end tests for the GXMLtoGeodatabase tool: each one writes or copies an input file, runs
 * the tool through ToolRun.Run, then reopens the output file geodatabase with ArcObjects to check
 * the classes, fields, spatial references, attribute values and vertices it produced. The success
 * case checks one feature class per category with field sizes taken from the numeric arguments,
 * while the failure cases check the return code of 1, the error text in the captured output and
 * that nothing was written. NewGdb and Rows are the shared helpers: a fresh empty geodatabase per
 * test, and every feature of a class in cursor order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using Xunit;

namespace OBVOZO.ArcGIS.Tests
{
    public class GXMLTests
    {
        [Fact]
        public void GXMLtoGeodatabaseMakesOneClassPerCategory()
        {
            // The tool writes into an existing workspace, so an empty file geodatabase is created
            // before it runs.
            string gdb = NewGdb();
            // 拡張子が大文字 (.XML) のファイル
            string input = Path.Combine(ToolRun.NewDir(), "KASEN.XML");
            // The sample is copied rather than used in place so that the input carries the
            // upper-case .XML extension.
            File.Copy(ToolRun.Data("gxml/sample.xml"), input);
            string output;
            // 文字列長 100、整数 5 桁、実数 10 桁 (小数部 3 桁)
            int rc = ToolRun.Run(out output, "GXMLtoGeodatabase", input, gdb, "100", "5", "10", "3");
            // The captured tool output is the assertion message, so a non-zero return code shows
            // the tool's own error text.
            Assert.True(rc == 0, output);

            IFeatureWorkspace fws = ToolRun.OpenGdb(gdb);
            List<string> names = new List<string>();
            // The expected list on the next assertion is order-sensitive, so it relies on the
            // order in which the workspace enumerates its feature classes.
            IEnumDataset e = ((IWorkspace)fws).get_Datasets(esriDatasetType.esriDTFeatureClass);
            for (IDataset ds = e.Next(); ds != null; ds = e.Next()) names.Add(ds.Name);
            Assert.Equal(new[] { "基準点", "道路", "建物" }, names);

            IFeatureClass pt = fws.OpenFeatureClass("基準点");
            // Point features are stored in a multipoint class, which is why the vertices below are
            // read through IPointCollection.get_Point(0) and not as IPoint.
            Assert.Equal(esriGeometryType.esriGeometryMultipoint, pt.ShapeType);
            Assert.Equal(2451, ((IGeoDataset)pt).SpatialReference.FactoryCode);
            Assert.Equal("サンプル地図", pt.AliasName);
            IField f = pt.Fields.get_Field(pt.FindField("点名"));
            Assert.Equal(esriFieldType.esriFieldTypeString, f.Type);
            // This length of 100 comes from the "100" string-length argument; the integer
            // precision of 5 and the double precision 10 and scale 3 below come from the next
            // three arguments.
            Assert.Equal(100, f.Length);
            f = pt.Fields.get_Field(pt.FindField("等級"));
            Assert.Equal(esriFieldType.esriFieldTypeInteger, f.Type);
            Assert.Equal(5, f.Precision);
            f = pt.Fields.get_Field(pt.FindField("標高"));
            Assert.Equal(esriFieldType.esriFieldTypeDouble, f.Type);
            Assert.Equal(10, f.Precision);
            Assert.Equal(3, f.Scale);
            List<IFeature> rows = Rows(pt);
            Assert.Equal(2, rows.Count);
            Assert.Equal("東京1", rows[0].get_Value(pt.FindField("点名")));
            // Field values come back boxed as object, so numbers go through Convert before being
            // compared; strings are compared directly.
            Assert.Equal(3, Convert.ToInt32(rows[0].get_Value(pt.FindField("等級"))));
            Assert.Equal(3.215, Convert.ToDouble(rows[0].get_Value(pt.FindField("標高"))));
            IPoint p = ((IPointCollection)rows[0].Shape).get_Point(0);
            Assert.Equal(-5912.345, p.X);
            Assert.Equal(-35468.21, p.Y);
            p = ((IPointCollection)rows[1].Shape).get_Point(0);
            Assert.Equal(-5850.0, p.X);
            Assert.Equal(-35400.5, p.Y);

            IFeatureClass line = fws.OpenFeatureClass("道路");
            Assert.Equal(esriGeometryType.esriGeometryPolyline, line.ShapeType);
            Assert.Equal(2451, ((IGeoDataset)line).SpatialReference.FactoryCode);
            rows = Rows(line);
            Assert.Equal(2, rows.Count);
            Assert.Equal("区道1号", rows[0].get_Value(line.FindField("路線名")));
            Assert.Equal(2, Convert.ToInt32(rows[0].get_Value(line.FindField("車線数"))));
            Assert.Equal(8.5, Convert.ToDouble(rows[0].get_Value(line.FindField("幅員"))));
            IPointCollection pc = (IPointCollection)rows[0].Shape;
            // The first road has three vertices, and index 2 is its last one.
            Assert.Equal(3, pc.PointCount);
            Assert.Equal(-5800.0, pc.get_Point(2).X);
            Assert.Equal(-35420.0, pc.get_Point(2).Y);

            IFeatureClass poly = fws.OpenFeatureClass("建物");
            Assert.Equal(esriGeometryType.esriGeometryPolygon, poly.ShapeType);
            Assert.Equal(2451, ((IGeoDataset)poly).SpatialReference.FactoryCode);
            rows = Rows(poly);
            Assert.Equal(2, rows.Count);
            Assert.Equal("庁舎", rows[0].get_Value(poly.FindField("名称")));
            Assert.Equal(1200.0, Convert.ToDouble(rows[0].get_Value(poly.FindField("面積"))));
            // 穴あきの面は外周と内周の 2 リング
            IGeometryCollection rings = (IGeometryCollection)rows[0].Shape;
            Assert.Equal(2, rings.GeometryCount);
            // Geometry 1 of the polygon is the inner ring, so its first vertex lies inside the
            // outer boundary.
            p = ((IPointCollection)rings.get_Geometry(1)).get_Point(0);
            Assert.Equal(-5890.0, p.X);
            Assert.Equal(-35490.0, p.Y);
            // The second building has no hole, so it has a single ring.
            Assert.Equal(1, ((IGeometryCollection)rows[1].Shape).GeometryCount);
            Assert.Equal("倉庫", rows[1].get_Value(poly.FindField("名称")));
        }

        /// <summary>
        /// A plain folder is refused as the output workspace; only the input and output arguments
        /// are given, and the directory must still be empty afterwards.
        /// </summary>
        [Fact]
        public void FolderAsOutputWorkspaceIsRejected()
        {
            string dir = ToolRun.NewDir();
            string output;
            int rc = ToolRun.Run(out output, "GXMLtoGeodatabase", ToolRun.Data("gxml/sample.xml"), dir);
            Assert.Equal(1, rc);
            Assert.Contains("ERROR: パラメータ 1 (output_ws): 出力先にフォルダーは指定できません", output);
            Assert.Empty(Directory.GetFileSystemEntries(dir));
        }

        /// <summary>
        /// The first case is well-formed XML with the wrong root element; the second is truncated
        /// XML that cannot be parsed, and each has its own message.
        /// </summary>
        [Theory]
        [InlineData("<root><a/></root>", "ファイルは G-XMLファイルではありません")]
        [InlineData("<G-XML><broken>", "ファイルの読み込みに失敗しました")]
        public void InputThatIsNotGXMLReportsAnError(string xml, string message)
        {
            string dir = ToolRun.NewDir();
            string input = Path.Combine(dir, "in.xml");
            File.WriteAllText(input, xml);
            string gdb = NewGdb();
            string output;
            int rc = ToolRun.Run(out output, "GXMLtoGeodatabase", input, gdb);
            Assert.Equal(1, rc);
            Assert.Contains(message, output);
            // Next() returning null means the geodatabase still holds no feature class after the
            // failed run.
            Assert.Null(((IWorkspace)ToolRun.OpenGdb(gdb)).get_Datasets(esriDatasetType.esriDTFeatureClass).Next());
        }

        /// <summary>座標系 (srsName の '#' の前の番号) と座標単位 (uom の '#' の後、unit.location の倍率、秒・分、単位の指定がなければ 1 倍)</summary>
        [Theory]
        [InlineData("srsName=\"2451#JGD2000\" unit.location=\"m\"", "", "-5912.345,-35468.21", 2451, -5912.345, -35468.21)]
        [InlineData("spatialreferencesystem=\"JGD 2000 / 9 (X, Y)\" unit.location=\"m\"", " uom=\"units.xml#mm\"", "-5912345,-35468210", 2451, -5912.345, -35468.21)]
        [InlineData("", "", "-5912.345,-35468.21", 0, -5912.345, -35468.21)]
        [InlineData("spatialreferencesystem=\"JGD 2000 / 9 (X, Y)\"", "", "-5912.345,-35468.21", 2451, -5912.345, -35468.21)]
        [InlineData("spatialreferencesystem=\"JGD 2000 / 9 (X, Y)\" unit.location=\"0.1m\"", "", "-59123.45,-354682.1", 2451, -5912.345, -35468.21)]
        [InlineData("spatialreferencesystem=\"JGD 2000 / (B, L)\" unit.location=\"sec\"", "", "503100,128700", 4612, 139.75, 35.75)]
        [InlineData("spatialreferencesystem=\"JGD 2000 / (B, L)\" unit.location=\"min\"", "", "8385,2145", 4612, 139.75, 35.75)]
        public void CoordinateSystemAndUnitsAreRead(string collection, string uom, string coordinates, int code, double x, double y)
        {
            string dir = ToolRun.NewDir();
            string input = Path.Combine(dir, "in.xml");
            // Builds a single point feature of category 点, so the class is named 点; collection
            // supplies the spatial reference and unit attributes and uom is inserted into the
            // coordinates tag.
            File.WriteAllText(input, "<G-XML><GeometricFeatureCollection " + collection + "><featureMember><GeometricFeature category=\"点\"><geometry>"
                + "<PointProperty><Point><coordinates" + uom + ">" + coordinates + "</coordinates></Point></PointProperty></geometry></GeometricFeature></featureMember>"
                + "</GeometricFeatureCollection></G-XML>");
            string gdb = NewGdb();
            string output;
            int rc = ToolRun.Run(out output, "GXMLtoGeodatabase", input, gdb);
            Assert.True(rc == 0, output);
            IFeatureClass fc = ToolRun.OpenGdb(gdb).OpenFeatureClass("点");
            Assert.Equal(code, ((IGeoDataset)fc).SpatialReference.FactoryCode);
            IPoint p = ((IPointCollection)Rows(fc)[0].Shape).get_Point(0);
            // Worked traces: "mm" turns -5912345 into -5912.345; a 0.1m unit turns -59123.45 into
            // -5912.345; with seconds 503100/3600 gives 139.75 and 128700/3600 gives 35.75; with
            // minutes 8385/60 gives 139.75 and 2145/60 gives 35.75. The 6-digit precision absorbs
            // floating-point rounding from those divisions.
            Assert.Equal(x, p.X, 6);
            Assert.Equal(y, p.Y, 6);
        }

        [Fact]
        public void ShapeOfAnotherTypeInACategoryIsDroppedWithAnError()
        {
            // 点のあとに線を持つ分類: 線は形状を設定するところで拒まれ、点のクラスが残る
            string input = Path.Combine(ToolRun.NewDir(), "in.xml");
            File.WriteAllText(input, "<G-XML><GeometricFeatureCollection srsName=\"2451#JGD2000\" unit.location=\"m\">"
                + "<featureMember><GeometricFeature category=\"混在\"><geometry><PointProperty><Point><coordinates>1,2</coordinates></Point></PointProperty></geometry></GeometricFeature></featureMember>"
                + "<featureMember><GeometricFeature category=\"混在\"><geometry><LineStringProperty><LineString><coordinates>1,2 3,4</coordinates></LineString></LineStringProperty></geometry></GeometricFeature></featureMember>"
                + "</GeometricFeatureCollection></G-XML>");
            string gdb = NewGdb();
            string output;
            // The run as a whole fails with return code 1 even though the first feature was
            // written.
            Assert.Equal(1, ToolRun.Run(out output, "GXMLtoGeodatabase", input, gdb));
            Assert.Contains("ジオメトリの型がフィーチャクラスと合いません", output);
            IFeatureClass fc = ToolRun.OpenGdb(gdb).OpenFeatureClass("混在");
            // The class type is fixed by the first feature of the category, so it stays a
            // multipoint class holding only that point.
            Assert.Equal(esriGeometryType.esriGeometryMultipoint, fc.ShapeType);
            Assert.Single(Rows(fc));
        }

        /// <summary>空のファイル ジオデータベースを作る</summary>
        private static string NewGdb()
        {
            // Each call uses its own new directory, so every test gets an isolated geodatabase at
            // <dir>/out.gdb.
            string dir = ToolRun.NewDir();
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            return Path.Combine(dir, "out.gdb");
        }

        private static List<IFeature> Rows(IFeatureClass fc)
        {
            List<IFeature> rows = new List<IFeature>();
            // A null filter returns every row, and recycling false gives each IFeature its own
            // object, so the list entries stay valid after the cursor moves on.
            IFeatureCursor c = fc.Search(null, false);
            for (IFeature f = c.NextFeature(); f != null; f = c.NextFeature()) rows.Add(f);
            return rows;
        }
    }
}

/*
 * Tests for the ImportFGDGML and ImportKGGML tools: input files are given as one ';'-separated
 * argument, the tool runs through ToolRun.Run, and the output workspace is reopened to check
 * feature classes, attributes, vertex order and the DEM rasters. Per-file runs name each class
 * from the file name with the layer first, while merged runs collect layers into one class per
 * layer and mesh DEMs into one raster. ReadRaster reads a whole raster into a [column, row] float
 * grid and also asserts its spatial reference code and its NoData value of -9999. The failure
 * theory checks error text and that the output workspace stays empty.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using Xunit;

namespace OBVOZO.ArcGIS.Tests
{
    public class KibanTests
    {
        /// <summary>
        /// Sample data paths under the test data folder; the file names carry the mesh code, layer
        /// and date parts that the tools turn into output names.
        /// </summary>
        const string RdEdg = "kiban/FG-GML-533945-RdEdg-20161001-0001.xml";
        const string BldA = "kiban/FG-GML-533945-BldA-20161001-0001.xml";
        const string DEM33 = "kiban/FG-GML-5339-45-33-DEM5A-20161001.xml";
        const string DEM34 = "kiban/FG-GML-5339-45-34-DEM5A-20161001.xml";

        [Fact]
        public void ImportFGDGMLMakesOneClassPerFile()
        {
            // 建築物は ZIP の中のフォルダに入れて渡す
            string dir = ToolRun.NewDir();
            // The zip holds a BldA folder containing the building file, so the import has to find
            // the file inside a subfolder of the archive.
            Directory.CreateDirectory(Path.Combine(dir, "zip", "BldA"));
            File.Copy(ToolRun.Data(BldA), Path.Combine(dir, "zip", "BldA", Path.GetFileName(BldA)));
            // 接頭辞のない項目は名前にレイヤ名があっても数えない
            File.WriteAllText(Path.Combine(dir, "zip", "BldA", "readme-BldA.txt"), "");
            string zip = Path.Combine(dir, "FG-GML-533945-BldA-20161001.zip");
            ZipFile.CreateFromDirectory(Path.Combine(dir, "zip"), zip);
            string gdb = NewGdb();
            string output;
            // Three inputs of different kinds in one argument: a plain GML file, a zip archive and
            // a DEM file.
            int rc = ToolRun.Run(out output, "ImportFGDGML", ToolRun.Data(RdEdg) + ";" + zip + ";" + ToolRun.Data(DEM33), gdb);
            Assert.True(rc == 0, output);

            IFeatureWorkspace fws = ToolRun.OpenGdb(gdb);
            // Worked name: FG-GML-533945-RdEdg-20161001-0001.xml becomes
            // RdEdg_FG_GML_533945_20161001_0001, with the layer name moved to the front and
            // hyphens turned into underscores.
            IFeatureClass line = fws.OpenFeatureClass("RdEdg_FG_GML_533945_20161001_0001");
            Assert.Equal(esriGeometryType.esriGeometryPolyline, line.ShapeType);
            Assert.Equal(4612, ((IGeoDataset)line).SpatialReference.FactoryCode);
            Assert.Equal("道路縁", line.AliasName);
            List<IFeature> rows = Rows(line);
            Assert.Equal(2, rows.Count);
            Assert.Equal("K1_1", rows[0].get_Value(line.FindField("ID")));
            Assert.Equal("fgoid:10-00200-11-6505-100001", rows[0].get_Value(line.FindField("TFID")));
            Assert.Equal("真幅道路", rows[0].get_Value(line.FindField("TYPE")));
            Assert.Equal("市区町村", rows[0].get_Value(line.FindField("ADMOFFICE")));
            Assert.Equal("中央通り", rows[1].get_Value(line.FindField("NAME")));
            // posList は「緯度 経度」、形状は X 経度・Y 緯度
            IPointCollection pc = (IPointCollection)rows[0].Shape;
            Assert.Equal(3, pc.PointCount);
            // The first posList pair is latitude 35.7 and longitude 139.6625, so it ends up as X
            // 139.6625 and Y 35.7.
            Assert.Equal(139.6625, pc.get_Point(0).X);
            Assert.Equal(35.7, pc.get_Point(0).Y);
            Assert.Equal(139.6631, pc.get_Point(2).X);
            Assert.Equal(35.701, pc.get_Point(2).Y);

            // The class name comes from the GML file inside the zip, not from the zip's own name.
            IFeatureClass poly = fws.OpenFeatureClass("BldA_FG_GML_533945_20161001_0001");
            Assert.Equal(esriGeometryType.esriGeometryPolygon, poly.ShapeType);
            rows = Rows(poly);
            Assert.Equal(2, rows.Count);
            Assert.Equal("普通建物", rows[0].get_Value(poly.FindField("TYPE")));
            Assert.Equal("市役所", rows[1].get_Value(poly.FindField("NAME")));
            Assert.Equal(1, ((IGeometryCollection)rows[0].Shape).GeometryCount);
            // 内周 (interior) は 2 つめのリング
            IGeometryCollection rings = (IGeometryCollection)rows[1].Shape;
            Assert.Equal(2, rings.GeometryCount);
            // Geometry 1 is the interior ring, and its first vertex is checked.
            IPoint p = ((IPointCollection)rings.get_Geometry(1)).get_Point(0);
            Assert.Equal(139.6612, p.X);
            Assert.Equal(35.7011, p.Y);

            // DEM: 3 列 2 行、データなし (-9999) は NoData
            float[,] v = ReadRaster(gdb, "DEM5m標高53394533", 4612);
            // The grid is indexed [column, row]: column 0 holds rows 10.5 and 20.5, and the -9999
            // cell in column 2, row 1 reads back as NaN.
            Assert.Equal(new float[,] { { 10.5f, 20.5f }, { 11.25f, 21.75f }, { 12f, float.NaN } }, v);
        }

        [Fact]
        public void ImportFGDGMLMergedMakesOneClassPerLayerAndOneDEM()
        {
            // 同じメッシュの DEM5B: DEM5A より先に書かれ、DEM5A のデータなしの升だけが残る
            string dir = ToolRun.NewDir();
            string dem5b = Path.Combine(dir, "FG-GML-5339-45-33-DEM5B-20161001.xml");
            // The DEM5B copy changes the 10.50 cell to 99.00 and fills the no-data cell with
            // 22.50; the expected grid keeps 10.5 from DEM5A and takes 22.5 only where DEM5A had
            // no data.
            File.WriteAllText(dem5b, File.ReadAllText(ToolRun.Data(DEM33)).Replace("地表面,10.50", "地表面,99.00").Replace("データなし,-9999.", "地表面,22.50"));
            // 隣の図郭の道路縁 (同じ内容) も同じクラスに入る
            string rdEdg2 = Path.Combine(dir, "FG-GML-533946-RdEdg-20161001-0001.xml");
            // The neighbouring-sheet copy has identical content, so the merged RdEdg class must
            // hold 2 + 2 = 4 rows.
            File.Copy(ToolRun.Data(RdEdg), rdEdg2);
            string gdb = NewGdb();
            string output;
            int rc = ToolRun.Run(out output, "ImportFGDGML",
                ToolRun.Data(RdEdg) + ";" + rdEdg2 + ";" + ToolRun.Data(BldA) + ";" + ToolRun.Data(DEM33) + ";" + dem5b + ";" + ToolRun.Data(DEM34),
                gdb, "true", "true", "JGD2011");
            Assert.True(rc == 0, output);

            IFeatureWorkspace fws = ToolRun.OpenGdb(gdb);
            IFeatureClass line = fws.OpenFeatureClass("RdEdg");
            Assert.Equal("GCS_JGD_2011", ((IGeoDataset)line).SpatialReference.Name);
            // Four rows mean both road-edge files went into the single class RdEdg, which is named
            // by layer only.
            Assert.Equal(4, Rows(line).Count);
            Assert.Equal(2, Rows(fws.OpenFeatureClass("BldA")).Count);

            // 東隣のメッシュ 53394534 が 4 列目から続く
            float[,] v = ReadRaster(gdb, "DEM5m結合", 104020);
            // Six columns: 0-2 come from mesh 33 (with the DEM5B fill), and columns 3-5 come from
            // mesh 34 to the east. The merged raster is checked against factory code 104020, not
            // 4612.
            Assert.Equal(new float[,] { { 10.5f, 20.5f }, { 11.25f, 21.75f }, { 12f, 22.5f }, { 30.5f, 40.5f }, { 31.25f, 41.75f }, { 32f, 42f } }, v);
        }

        /// <summary>SDE (接続プロパティが指すフォルダ) にも DEM は図郭ごと・結合ともラスタで入る</summary>
        [Theory]
        [InlineData("false", "DEM5m標高53394533", 4612)]
        [InlineData("true", "DEM5m結合", 104020)]
        public void ImportFGDGMLWritesDEMToSDE(string merge, string name, int code)
        {
            // A folder whose name ends in .sde is the output; ReadRaster opens it with the SDE
            // workspace factory because of that suffix.
            string sde = Path.Combine(ToolRun.NewDir(), "out.sde");
            Directory.CreateDirectory(sde);
            string output;
            // The same flag is passed for both merge settings, so one case writes a per-mesh
            // raster and the other a merged one, from the single DEM33 input.
            int rc = ToolRun.Run(out output, "ImportFGDGML", ToolRun.Data(DEM33), sde, merge, merge);
            Assert.True(rc == 0, output);
            Assert.Equal(new float[,] { { 10.5f, 20.5f }, { 11.25f, 21.75f }, { 12f, float.NaN } }, ReadRaster(sde, name, code));
        }

        [Fact]
        public void ImportKGGMLMakesTheLayersClass()
        {
            string gdb = NewGdb();
            string output;
            int rc = ToolRun.Run(out output, "ImportKGGML", ToolRun.Data("kiban/DKG-GML-533945-RdCL-20140601-0001.xml"), gdb);
            Assert.True(rc == 0, output);

            // The KG file follows the same naming rule: DKG-GML-533945-RdCL-20140601-0001 becomes
            // RdCL_DKG_GML_533945_20140601_0001.
            IFeatureClass fc = ToolRun.OpenGdb(gdb).OpenFeatureClass("RdCL_DKG_GML_533945_20140601_0001");
            Assert.Equal(esriGeometryType.esriGeometryPolyline, fc.ShapeType);
            Assert.Equal("GCS_JGD_2011", ((IGeoDataset)fc).SpatialReference.Name);
            Assert.Equal("道路中心線", fc.AliasName);
            List<IFeature> rows = Rows(fc);
            Assert.Equal(2, rows.Count);
            Assert.Equal("R1_1", rows[0].get_Value(fc.FindField("ID")));
            Assert.Equal("D27-1401-000101", rows[0].get_Value(fc.FindField("RID")));
            Assert.Equal("内堀通り", rows[0].get_Value(fc.FindField("NAME")));
            // Numeric attributes come back boxed, so WIDTH and LVORDER go through Convert before
            // they are compared.
            Assert.Equal(15.5, Convert.ToDouble(rows[0].get_Value(fc.FindField("WIDTH"))));
            Assert.Equal("橋・高架", rows[1].get_Value(fc.FindField("STATE")));
            Assert.Equal(1, Convert.ToInt32(rows[1].get_Value(fc.FindField("LVORDER"))));
            IPointCollection pc = (IPointCollection)rows[1].Shape;
            Assert.Equal(2, pc.PointCount);
            Assert.Equal(139.753, pc.get_Point(1).X);
            Assert.Equal(35.683, pc.get_Point(1).Y);
        }

        [Fact]
        public void FGDAndKGFilesInOneRunAreBothRead()
        {
            // スキーマは最初の種類 (FGD) のものだけ読み込まれる
            string gdb = NewGdb();
            string output;
            // ImportKGGML is given an FGD file first and a KG file second; both classes must come
            // out with their two rows each.
            int rc = ToolRun.Run(out output, "ImportKGGML", ToolRun.Data(RdEdg) + ";" + ToolRun.Data("kiban/DKG-GML-533945-RdCL-20140601-0001.xml"), gdb);
            Assert.True(rc == 0, output);
            IFeatureWorkspace fws = ToolRun.OpenGdb(gdb);
            Assert.Equal(2, Rows(fws.OpenFeatureClass("RdEdg_FG_GML_533945_20161001_0001")).Count);
            Assert.Equal(2, Rows(fws.OpenFeatureClass("RdCL_DKG_GML_533945_20140601_0001")).Count);
        }

        /// <summary>パーソナル ジオデータベース・フォルダへの出力、FGD/KG の GML でないファイルはエラー</summary>
        [Theory]
        [InlineData("ImportFGDGML", "mdb", "ERROR: パラメータ 1 (output_ws): パーソナルジオデータベースには出力できません")]
        [InlineData("ImportKGGML", "mdb", "ERROR: パラメータ 1 (output_ws): パーソナルジオデータベースには出力できません")]
        [InlineData("ImportFGDGML", "folder", "ERROR: パラメータ 1 (output_ws): フォルダーには出力できません")]
        [InlineData("ImportKGGML", "folder", "ERROR: パラメータ 1 (output_ws): フォルダーには出力できません")]
        [InlineData("ImportFGDGML", "other.xml", "ERROR: パラメータ 0 (input_files): 無効な入力ファイルが指定されています")]
        [InlineData("ImportKGGML", "other.xml", "ERROR: パラメータ 0 (input_files): 無効な入力ファイルが指定されています")]
        [InlineData("ImportFGDGML", "FG-GML-533945-RdEdg-20161001-0009.xml", "無効な入力ファイルが指定されました")]
        public void WrongOutputOrInputGivesTheToolsError(string tool, string kind, string message)
        {
            string dir = ToolRun.NewDir();
            // The valid sample matching the tool is the default input, and a new file geodatabase
            // is the default output, so each case changes only one side.
            string input = ToolRun.Data(tool == "ImportFGDGML" ? RdEdg : "kiban/DKG-GML-533945-RdCL-20140601-0001.xml");
            string output = NewGdb();
            if (kind == "mdb")
            {
                // A personal geodatabase is created so that the tool sees an existing .mdb
                // workspace.
                new AccessWorkspaceFactoryClass().Create(dir, "out.mdb", null, 0);
                output = Path.Combine(dir, "out.mdb");
            }
            else if (kind == "folder")
                output = dir;
            else
            {
                // 名前だけ FG-GML のファイルも、中身が GML でなければ取り込めない
                input = Path.Combine(dir, kind);
                // A well-formed XML file with an unrelated root; for the last case its name is
                // shaped like an FGD file, so only the content marks it as invalid, and that case
                // expects a different message.
                File.WriteAllText(input, "<?xml version=\"1.0\"?>\n<root/>\n");
            }
            string text;
            int rc = ToolRun.Run(out text, tool, input, output);
            Assert.Equal(1, rc);
            Assert.Contains(message, text);
            if (kind != "folder")
                Assert.Null((kind == "mdb" ? new AccessWorkspaceFactoryClass().OpenFromFile(output, 0) : (IWorkspace)ToolRun.OpenGdb(output)).get_Datasets(esriDatasetType.esriDTAny).Next());
        }

        /// <summary>ラスタを升目 [列, 行] で読む (NoData は NaN)</summary>
        private static float[,] ReadRaster(string gdb, string name, int code)
        {
            // The .sde suffix selects the SDE factory; any other path is opened as a file
            // geodatabase.
            IRasterWorkspaceEx rws = (IRasterWorkspaceEx)(gdb.EndsWith(".sde") ? new SdeWorkspaceFactoryClass() : (IWorkspaceFactory)new FileGDBWorkspaceFactoryClass()).OpenFromFile(gdb, 0);
            IRaster raster = ((IRasterDataset2)rws.OpenRasterDataset(name)).CreateFullRaster();
            IRasterProps props = (IRasterProps)raster;
            Assert.Equal(code, props.SpatialReference.FactoryCode);
            Assert.Equal(-9999.0, Convert.ToDouble(props.NoDataValue));
            IPnt size = new PntClass();
            // The pixel block is sized to the full raster width and height and read from origin
            // (0,0), so one Read call returns every cell.
            size.SetCoords(props.Width, props.Height);
            IPixelBlock3 block = (IPixelBlock3)raster.CreatePixelBlock(size);
            IPnt origin = new PntClass();
            origin.SetCoords(0, 0);
            raster.Read(origin, block);
            // Band 0's pixel data is cast to float[,]; the cast assumes the raster's pixel type is
            // 32-bit float.
            return (float[,])block.get_PixelData(0);
        }

        /// <summary>空のファイル ジオデータベースを作る</summary>
        private static string NewGdb()
        {
            // Each call uses a fresh directory, so every test writes into its own empty out.gdb.
            string dir = ToolRun.NewDir();
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            return Path.Combine(dir, "out.gdb");
        }

        private static List<IFeature> Rows(IFeatureClass fc)
        {
            List<IFeature> rows = new List<IFeature>();
            // A null filter returns every row, and recycling false keeps each IFeature a distinct
            // object, so the list entries stay usable.
            IFeatureCursor c = fc.Search(null, false);
            for (IFeature f = c.NextFeature(); f != null; f = c.NextFeature()) rows.Add(f);
            return rows;
        }
    }
}

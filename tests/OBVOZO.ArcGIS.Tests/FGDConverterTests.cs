/*
 * Drives FGDConverter.Program.Import and Export on a road-edge (RdEdg) sample and checks the
 * results. Import writes into a new file geodatabase, and the test checks the class schema,
 * aliases and rows. It then edits one feature, exports the class to XML, checks the XML with
 * XPath, and imports the export again to compare rows. Messages from each call are collected in a
 * GPMessagesClass, and Text joins them so they appear in assertion failures. The other tests cover
 * ZIP input, class naming and name clashes, a missing workspace, and the Schema 3.0 template.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.FGDConverter;
using Xunit;

namespace OBVOZO.ArcGIS.Tests
{
    /// <summary>003 の Importer と clsBMapWriter を example/FGDConverter と同じ呼び方で</summary>
    public class FGDConverterTests
    {
        private static readonly string Sample = ToolRun.Data("fgd/FG-JPS-533945-RdEdg-20080401-0001.xml");

        private static string NewGdb()
        {
            string dir = ToolRun.NewDir();
            new FileGDBWorkspaceFactoryClass().Create(dir, "out.gdb", null, 0);
            return Path.Combine(dir, "out.gdb");
        }

        private static IGPMessages Import(string file, string gdb, bool merge)
        {
            IGPMessages messages = new GPMessagesClass();
            // Inside OBVOZO.ArcGIS.Tests the name FGDConverter would resolve to the namespace
            // OBVOZO.ArcGIS.FGDConverter, so global:: is needed to reach the top-level
            // FGDConverter namespace.
            global::FGDConverter.Program.Import(file, gdb, merge, messages);
            return messages;
        }

        private static IGPMessages Write(string gdb, string className, string xml, string schema)
        {
            IGPMessages messages = new GPMessagesClass();
            // The arguments are: "export", workspace, class, tag, output file, schema label,
            // dataset title, date and metadata ID. A false return fails the test and shows the
            // collected messages.
            Assert.True(global::FGDConverter.Program.Export(new[] { "export", gdb, className, "RdEdg", xml, schema, "基盤地図情報（道路縁）", "2008-04-01", "fmdid:10-0200" }, messages), Text(messages));
            return messages;
        }

        private static string Text(IGPMessages m)
        {
            return string.Join("\n", Enumerable.Range(0, m.Count).Select(i => m.GetMessage(i).Description));
        }

        /// <summary>各フィーチャの ID、地物ID、種別、名称、管理主体、頂点 (経度, 緯度)</summary>
        private static List<object[]> Rows(string gdb, string className)
        {
            IFeatureClass fc = ToolRun.OpenGdb(gdb).OpenFeatureClass(className);
            List<object[]> rows = new List<object[]>();
            IFeatureCursor c = fc.Search(null, false);
            for (IFeature f = c.NextFeature(); f != null; f = c.NextFeature())
            {
                // The cast assumes the class has line or polygon shapes, as RdEdg does.
                IPointCollection pc = (IPointCollection)f.Shape;
                rows.Add(new object[] {
                    f.get_Value(fc.FindField("ID")), f.get_Value(fc.FindField("TFID")), f.get_Value(fc.FindField("TYPE")),
                    f.get_Value(fc.FindField("NAME")), f.get_Value(fc.FindField("ADMOFFICE")),
                    string.Join(" ", Enumerable.Range(0, pc.PointCount).Select(i => pc.get_Point(i).X + "," + pc.get_Point(i).Y)) });
            }
            return rows;
        }

        [Fact]
        public void ImportThenWriteGivesTheSameRoadEdges()
        {
            string gdb = NewGdb();
            IGPMessages m = Import(Sample, gdb, true);
            Assert.False(m.IsError(), Text(m));

            IFeatureClass fc = ToolRun.OpenGdb(gdb).OpenFeatureClass("RdEdg");
            Assert.Equal("道路縁", fc.AliasName);
            Assert.Equal(esriGeometryType.esriGeometryPolyline, fc.ShapeType);
            // 4612 is the EPSG code of geographic JGD2000.
            Assert.Equal(4612, ((IGeoDataset)fc).SpatialReference.FactoryCode);
            Assert.Equal("地物ID", fc.Fields.get_Field(fc.FindField("TFID")).AliasName);
            List<object[]> rows = Rows(gdb, "RdEdg");
            Assert.Equal(2, rows.Count);
            // A road edge with no name in the source has NAME as DBNull.
            Assert.Equal(new object[] { "K1_1", "fgoid:10-00200-11-6505-300001", "真幅道路", System.DBNull.Value, "市区町村",
                "139.6625,35.7 139.663,35.7005 139.6631,35.701" }, rows[0]);
            Assert.Equal(new object[] { "K2_1", "fgoid:10-00200-11-6505-300002", "庭園路等", "中央通り", "都道府県",
                "139.664,35.702 139.6648,35.7025" }, rows[1]);
            // Object ID 1 is the first imported feature.
            IFeature f = fc.GetFeature(1);
            Assert.Equal("2008-04-01", f.get_Value(fc.FindField("LFSPANFR")));
            Assert.Equal("2500", f.get_Value(fc.FindField("ORGGILVL")));
            Assert.Equal("表示", f.get_Value(fc.FindField("VIS")));
            // 名称の & と < は文字のまま書き出して読み戻す
            f = fc.GetFeature(2);
            f.set_Value(fc.FindField("NAME"), "中央&<通り>");
            f.Store();
            // The expected row is updated in the same way, for the comparison after re-import.
            rows[1][3] = "中央&<通り>";

            // 書き出した FGD ファイル (Shift_JIS)
            string xml = Path.Combine(ToolRun.NewDir(), "FG-JPS-533945-RdEdg-20080401-0001.xml");
            Write(gdb, "RdEdg", xml, "Schema 1.0");
            XmlDocument doc = new XmlDocument();
            doc.Load(xml);
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("f", "http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema");
            ns.AddNamespace("jps", "http://www.gsi.go.jp/GIS/jpgis/standardSchemas2.0_2008-04");
            // Elements are namespaced, so XPath needs these prefix bindings; prefix names need not
            // match the file's own.
            Assert.Equal("基盤地図情報（道路縁）", doc.SelectSingleNode("/f:GI/f:exchangeMetadata/jps:datasetCitation/jps:title", ns).InnerText);
            Assert.Equal("基盤地図情報メタデータ ID=fmdid:10-0200", doc.SelectSingleNode("/f:GI/f:exchangeMetadata/jps:metadataCitation/jps:title", ns).InnerText);
            XmlNodeList edges = doc.SelectNodes("/f:GI/f:dataset/f:RdEdg", ns);
            Assert.Equal(2, edges.Count);
            XmlElement e = (XmlElement)edges[1];
            Assert.Equal("K2_1", e.GetAttribute("id"));
            Assert.Equal("fgoid:10-00200-11-6505-300002", e.GetAttribute("uuid"));
            Assert.Equal("fgoid:10-00200-11-6505-300002", e.SelectSingleNode("f:fid", ns).InnerText);
            Assert.Equal("2008-04-01", e.SelectSingleNode("f:devDate/jps:position/jps:date8601", ns).InnerText);
            Assert.Equal("2500", e.SelectSingleNode("f:orgGILvl", ns).InnerText);
            Assert.Equal("K2_2", ((XmlElement)e.SelectSingleNode("f:loc", ns)).GetAttribute("id"));
            Assert.Equal("fguuid:jgd2000.bl", ((XmlElement)e.SelectSingleNode("f:loc/jps:CRS", ns)).GetAttribute("uuidref"));
            // In the XML each point is "latitude longitude", the reverse of the feature's x,y:
            // 139.664,35.702 becomes "35.702 139.664".
            Assert.Equal(new[] { "35.702 139.664", "35.7025 139.6648" },
                e.SelectNodes("f:loc/jps:segment/jps:GM_LineString/jps:controlPoint/jps:column", ns).Cast<XmlNode>().Select(n => n.InnerText).ToArray());
            // InnerText decodes the escaped & and <, so the name reads back unchanged.
            Assert.Equal(new[] { "庭園路等", "中央&<通り>", "都道府県" },
                new[] { "type", "name", "admOffice" }.Select(t => e.SelectSingleNode("f:" + t, ns).InnerText).ToArray());

            // 書き出したファイルを取り込み直すと同じフィーチャ (なかった名称は空文字列で書かれる)
            string back = NewGdb();
            m = Import(xml, back, true);
            Assert.False(m.IsError(), Text(m));
            // The missing name was written as an empty element, so it comes back as "" rather than
            // DBNull.
            rows[0][3] = "";
            Assert.Equal(rows, Rows(back, "RdEdg"));
        }

        [Fact]
        public void ImportNamesClassesPerFileOrByTagAndKeepsExistingOnes()
        {
            // ZIP の中のファイル、ファイルごとのクラス (タグ + 最初の地物ID)
            string gdb = NewGdb();
            // With merge false the class is named after the tag and the first feature ID, with
            // "fgoid:" dropped and '-' turned into '_': fgoid:10-00200-11-6505-300001 gives
            // RdEdg_10_00200_11_6505_300001.
            IGPMessages m = Import(ToolRun.Data("fgd/FG-JPS-533945-RdEdg-20080401.zip"), gdb, false);
            Assert.False(m.IsError(), Text(m));
            Assert.Equal(2, Rows(gdb, "RdEdg_10_00200_11_6505_300001").Count);

            // まとめると タグ名、同じ名前があれば _1 を付けて知らせる
            Import(Sample, gdb, true);
            // The first merged import creates RdEdg, so this second one must use RdEdg_1, keep the
            // existing class and report the rename.
            m = Import(Sample, gdb, true);
            Assert.False(m.IsError(), Text(m));
            Assert.Contains("出力名 RdEdg が既に存在する為 RdEdg より RdEdg_1 に変更します", Text(m));
            Assert.Equal(2, Rows(gdb, "RdEdg_1").Count);
        }

        [Fact]
        public void ImportIntoMissingWorkspaceReportsAnError()
        {
            // Nothing is created at this path, so Import has no workspace to open.
            IGPMessages m = Import(Sample, Path.Combine(ToolRun.NewDir(), "none.gdb"), true);
            Assert.True(m.IsError());
        }

        [Fact]
        public void WriteWithSchema3UsesThe2009Template()
        {
            string gdb = NewGdb();
            Import(Sample, gdb, true);
            string xml = Path.Combine(ToolRun.NewDir(), "out.xml");
            Write(gdb, "RdEdg", xml, "Schema 3.0");
            XmlDocument doc = new XmlDocument();
            doc.Load(xml);
            // Schema 3.0 selects the 2009-05 jps namespace, while Schema 1.0 in the first test
            // gives 2008-04.
            Assert.Equal("http://www.gsi.go.jp/GIS/jpgis/standardSchemas2.1_2009-05", doc.DocumentElement.GetNamespaceOfPrefix("jps"));
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("f", "http://fgd.gsi.go.jp/spec/2008/FGD_DLD_Schema");
            ns.AddNamespace("jps", "http://www.gsi.go.jp/GIS/jpgis/standardSchemas2.1_2009-05");
            Assert.Equal("2008-04-01", doc.SelectSingleNode("/f:GI/f:exchangeMetadata/jps:datasetCitation/jps:date/jps:date", ns).InnerText);
            // One segment per exported feature.
            Assert.Equal(2, doc.SelectNodes("/f:GI/f:dataset/f:RdEdg/f:loc/jps:segment", ns).Count);
        }
    }
}

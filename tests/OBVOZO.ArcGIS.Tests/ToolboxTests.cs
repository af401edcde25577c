/*
 * Tests GPFunctionFactory and the tools it makes. They check that the factory lists twelve tools
 * in a fixed order and resolves each by name. They check that a run through ToolRun fails with
 * exit code 1 when validation fails, and that Execute reports errors when parameters hold no
 * values.
 */
using System.Collections.Generic;
using System.IO;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.GPTool;
using Xunit;

namespace OBVOZO.ArcGIS.Tests
{
    public class ToolboxTests
    {
        [Fact]
        public void FactoryListsTwelveToolsEachReachableByName()
        {
            GPFunctionFactory factory = new GPFunctionFactory();
            List<string> names = new List<string>();
            IEnumGPName e = factory.GetFunctionNames();
            // Next returns null once the enumeration ends.
            for (IGPName n = e.Next(); n != null; n = e.Next())
            {
                names.Add(n.Name);
                Assert.False(string.IsNullOrEmpty(n.DisplayName));
                Assert.False(string.IsNullOrEmpty(n.Category));
                // Each listed name must resolve through both GetFunction and GetFunctionName to an
                // object matching the enumerated one.
                Assert.Equal(n.Name, factory.GetFunction(n.Name).Name);
                Assert.Equal(n.DisplayName, factory.GetFunctionName(n.Name).DisplayName);
            }
            // Assert.Equal compares the sequences in order, so changing the factory's listing
            // order fails this test.
            Assert.Equal(new[] { "DMtoGeodatabase", "CheckDM", "GXMLtoGeodatabase", "SIMAtoGeodatabase", "GeodatabasetoSIMA", "SXFtoGeodatabase",
                "ExporttoSXF", "chiseki2000toGeodatabase", "Geodatabasetochiseki2000", "ImportFGDGML", "ImportKGGML", "ImportMOJ" }, names);
            Assert.Null(factory.GetFunction("NoSuchTool"));
        }

        [Fact]
        public void MissingInputFileFailsValidationOfParameterZero()
        {
            string dir = ToolRun.NewDir();
            string output;
            // The input path is in a new empty folder, so it cannot exist.
            int rc = ToolRun.Run(out output, "SIMAtoGeodatabase", Path.Combine(dir, "none.sim"), Path.Combine(dir, "out.gdb"));
            Assert.Equal(1, rc);
            Assert.Contains("ERROR: パラメータ 0", output);
        }

        /// <summary>検証を経ずに Execute が呼ばれても、検証のエラーを実行のメッセージに返す</summary>
        [Theory]
        [InlineData("DMtoGeodatabase")]
        [InlineData("GXMLtoGeodatabase")]
        [InlineData("SIMAtoGeodatabase")]
        [InlineData("GeodatabasetoSIMA")]
        [InlineData("SXFtoGeodatabase")]
        [InlineData("ExporttoSXF")]
        [InlineData("chiseki2000toGeodatabase")]
        [InlineData("Geodatabasetochiseki2000")]
        [InlineData("ImportFGDGML")]
        [InlineData("ImportKGGML")]
        public void ExecuteWithoutValuesReportsTheValidationErrors(string name)
        {
            IGPFunction tool = new GPFunctionFactory().GetFunction(name);
            IGPMessages messages = new GPMessagesClass();
            // Passes the tool's own ParameterInfo without validating it first, with a null
            // environment.
            tool.Execute(tool.ParameterInfo, new TrackCancelClass(), null, messages);
            Assert.True(messages.IsError());
        }

        [Fact]
        public void CheckDMWithNoCheckChosenFails()
        {
            string dir = ToolRun.NewDir();
            string dm = Path.Combine(dir, "a.dm");
            // An existing empty file lets the input parameter pass, so the failure comes from both
            // check flags being "false".
            File.WriteAllText(dm, "");
            string output;
            int rc = ToolRun.Run(out output, "CheckDM", dm, "false", "false", dir);
            Assert.Equal(1, rc);
            Assert.Contains("チェック項目が指定されていません", output);
        }
    }
}

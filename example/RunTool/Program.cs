// ArcGIS がツールボックスに対してすることだけをする起動プログラム。
//   RunTool                          … ツールの一覧 (名前、表示名、カテゴリ)
//   RunTool <ツール> <値0> <値1> …   … ParameterInfo、各値を DataType.CreateValue で設定 ("#" は既定値のまま、
//                                       値テーブルは行を ";"、列を空白で区切る)、検証、同じインスタンスで Execute
// メッセージはすべて表示し、エラーが報告されたら終了コード 1。
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.GPTool;

namespace RunTool
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            // UTF-8 without a BOM, matching the other command-line program.
            Console.OutputEncoding = new System.Text.UTF8Encoding(false);
            IGPFunctionFactory factory = new GPFunctionFactory();
            // With no arguments, the program lists each name the factory enumerates, tab-separated
            // with display name and category, and returns 0.
            if (args.Length == 0)
            {
                IEnumGPName names = factory.GetFunctionNames();
                for (IGPName n = names.Next(); n != null; n = names.Next())
                    Console.WriteLine(n.Name + "\t" + n.DisplayName + "\t" + n.Category);
                return 0;
            }
            // Otherwise args[0] names the tool and the remaining arguments are positional
            // parameter values.
            return Run(factory, args, Console.Out);
        }

        /// <summary>ツールを検証し、エラーがなければ実行する。エラーがあれば 1 を返す。</summary>
        public static int Run(IGPFunctionFactory factory, string[] args, System.IO.TextWriter output)
        {
            IGPFunction tool = factory.GetFunction(args[0]);
            // Unknown or unlicensed tools stop with exit code 1 before any parameter is set.
            if (tool == null) { output.WriteLine("ERROR: ツールがありません: " + args[0]); return 1; }
            if (!tool.IsLicensed()) { output.WriteLine("ERROR: ツールのライセンスがありません: " + args[0]); return 1; }

            IArray parameters = tool.ParameterInfo;
            // Parameter i - 1 receives args[i], and values beyond the parameter count are ignored.
            // For example, "RunTool T # x" leaves parameter 0 at its default and sets parameter 1
            // from "x".
            for (int i = 1; i < args.Length && i - 1 < parameters.Count; i++)
            {
                if (args[i] == "#") continue;
                IGPParameterEdit p = (IGPParameterEdit)parameters.get_Element(i - 1);
                // Only ArgumentException from CreateValue becomes a parameter error here; any
                // other exception propagates out of Run.
                try { p.Value = p.DataType.CreateValue(args[i]); }
                catch (ArgumentException ex) { output.WriteLine("ERROR: パラメータ " + (i - 1) + " (" + p.Name + "): " + ex.Message); return 1; }
            }

            IGPMessages validation;
            IGPFunction2 tool2 = tool as IGPFunction2;
            try
            {
                // For IGPFunction2 tools, the order is UpdateParameters, then the generic
                // InternalValidate, then UpdateMessages, which can adjust that result. Other tools
                // use Validate alone.
                if (tool2 != null)
                {
                    tool2.UpdateParameters(parameters, null);
                    validation = new GPUtilitiesClass().InternalValidate(parameters, parameters, true, false, null);
                    tool2.UpdateMessages(parameters, null, validation);
                }
                else
                    validation = tool.Validate(parameters, true, null);
            }
            catch (Exception ex) { output.WriteLine("ERROR: " + ex.Message); return 1; }

            bool failed = false;
            // Validation message i is reported against parameter i. With three parameters, a
            // message at index 4 prints "パラメータ 4" without a name.
            for (int i = 0; validation != null && i < validation.Count; i++)
            {
                IGPMessage m = validation.GetMessage(i);
                if (m.IsError() || m.IsWarning())
                {
                    IGPParameter p = i < parameters.Count ? (IGPParameter)parameters.get_Element(i) : null;
                    output.WriteLine((m.IsError() ? "ERROR" : "WARNING") + ": パラメータ " + i + (p == null ? "" : " (" + p.Name + ")") + ": " + m.Description);
                    // Warnings are printed, but only errors stop the run before Execute.
                    failed |= m.IsError();
                }
            }
            if (failed) return 1;

            IGPMessages messages = new GPMessagesClass();
            // An exception from Execute becomes an error message, so messages added before it
            // still print and the exit code becomes 1.
            try { tool.Execute(parameters, new TrackCancelClass(), null, messages); }
            catch (Exception ex) { messages.AddError(-1, ex.ToString()); }
            for (int i = 0; i < messages.Count; i++)
            {
                IGPMessage m = messages.GetMessage(i);
                output.WriteLine((m.IsError() ? "ERROR: " : m.IsWarning() ? "WARNING: " : "") + m.Description);
            }
            return messages.IsError() ? 1 : 0;
        }
    }
}

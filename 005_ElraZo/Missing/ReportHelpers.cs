// Helpers the financial and earnings report builders of ElraZo.FinancialReportsAndStreams.cs (낗, 냕) call under hidden names: 寧어 and the index
// 넌넌醴敎 (the fiscal month/quarter cells), 제어, 냀냎 and 넌化 (a figure with its ratio). They stand nowhere in the
// repository and their calls do not tell what they compute, so none is guessed: each refuses (NotSupportedException),
// which the builders catch and log, giving the report's header without rows. Nothing in this build calls the
// builders (GenerateReport, ElraZo.Reports.cs, does not name them).
namespace ElraZo
{
    internal static class ReportHelpers
    {
        private static NotSupportedException Absent(string name) => new("{" + name + "} is not in this build");

        internal static string[] 寧어(this string value) => throw Absent(nameof(寧어));
        internal static double 제어(this double ratio) => throw Absent(nameof(제어));
        internal static double 냀냎(this double value) => throw Absent(nameof(냀냎));
        internal static double 넌化(this double value, double ratio, double other) => throw Absent(nameof(넌化));
    }

    public sealed partial class ElraZo
    {
        private static int 넌넌醴敎 => throw new NotSupportedException("{넌넌醴敎} is not in this build");
    }
}

// Chart info area: stand-in for the hidden resource holder Resources the info window's columns
// (src/ChartInfo/TimeValue.cs) read (their texts are absent): the columns take the members' names as localization keys
// (nameof); the percent format is a marker made from its name; no text is guessed.
namespace ChartInfo
{
    internal static class Resources
    {
        public const string lbTime = "{Resources.lbTime}";
        public const string lbMarket = "{Resources.lbMarket}";
        public const string BarNumber = "{Resources.BarNumber}";
        public const string lbBars = "{Resources.lbBars}";
        public const string Close = "{Resources.Close}";
        public const string lbClose = "{Resources.lbClose}";
        public const string lbChangePct = "{Resources.lbChangePct}";
        public const string gfPct = "{Resources.gfPct}";
    }
}

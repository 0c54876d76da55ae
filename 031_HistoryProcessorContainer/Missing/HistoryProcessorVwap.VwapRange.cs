// VWAP's calculator (src/HistoryProcessorVwap/VwapCalculator.cs) works on VwapRange and IntradayRollingVwapRange, defined
// nowhere: they are the VWAP sources beside it under other names, VwapSourceBase (one cumulative range) and
// VwapSourcePerBar (a range rolling over its last OtherBarsInRow bars), joined by aliases in VwapCalculator.cs; their
// points (VwapItem there) are VwapHistoryItem. These are the range members the calculator and the processor call.
using HistoryProcessorContainer;
using HistoryProcessorVwap.Models;

namespace HistoryProcessorVwap;

internal static class VwapRangeMembers
{
    /// <summary>Adds an item to the range: true adds it to the running sums (a new trade or bar), false replaces the share of the last one (an update of it).</summary>
    public static void Calculate(this VwapSourceBase range, IVWAPSourceItem item, bool updateExisting) => range.AddData(item, updateExisting);

    /// <summary>Drops the range's points once a following range starts.</summary>
    public static void Clear(this VwapSourceBase range) => range.VWAPs?.Clear();

    /// <summary>The range's newest point, or null before any.</summary>
    public static VwapHistoryItem Last(this VwapSourceBase range) => range.GetLast();
}

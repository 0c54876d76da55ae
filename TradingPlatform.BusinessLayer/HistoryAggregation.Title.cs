using System.Text.RegularExpressions;

namespace TradingPlatform.BusinessLayer;

public abstract partial class HistoryAggregation
{
    /// <summary>The aggregation's name as the user reads it: its kind in words, e.g. "Time", "Tick bars",
    /// "Volume profile".</summary>
    public virtual string Title
    {
        get
        {
            var kind = this.GetType().Name;
            if (kind.StartsWith(nameof(HistoryAggregation), StringComparison.Ordinal) && kind.Length > nameof(HistoryAggregation).Length)
                kind = kind.Substring(nameof(HistoryAggregation).Length);
            var words = Regex.Split(kind, "(?<=[a-z])(?=[A-Z])");
            return string.Join(" ", words.Select((w, i) => i == 0 ? w : w.ToLowerInvariant()));
        }
    }
}

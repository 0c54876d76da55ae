namespace TradingPlatform.BusinessLayer;

public partial class ReportType
{
    /// <summary>The connection whose vendor serves the report (set when the connection lists its report types).</summary>
    public string ConnectionId { get; set; }
}

public partial class ReportType : IComparable
{
    /// <summary>Report types sort by name (then id), as a list of them is shown.</summary>
    public int CompareTo(object obj) => obj is ReportType other
        ? (string.Compare(this.Name, other.Name, StringComparison.Ordinal) is int c && c != 0 ? c : this.Id.CompareTo(other.Id))
        : 1;
}

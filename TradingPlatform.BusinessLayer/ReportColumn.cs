namespace TradingPlatform.BusinessLayer;

/// <summary>A report column: its header and how its cells are compared when sorted.</summary>
public partial class ReportColumn
{
    public ReportColumn(string header, ComparingType comparingType)
    {
        this.Header = header;
        this.ComparingType = comparingType;
    }

    public string Header { get; }

    public ComparingType ComparingType { get; }

    public ColouringModes ColouringMode { get; init; }
}

namespace TradingPlatform.BusinessLayer;

/// <summary>A report's table: its columns and its rows of cells.</summary>
public partial class Report
{
    public List<ReportColumn> Columns { get; } = new();

    public List<ReportRow> Rows { get; set; } = new();

    public void AddColumn(string header, ComparingType comparingType = ComparingType.String) => this.Columns.Add(new ReportColumn(header, comparingType));

    /// <summary>A column whose cells are coloured as the mode says (e.g. positive green, negative red).</summary>
    public void AddColumn(string header, ComparingType comparingType, ColouringModes colouringMode) => this.Columns.Add(new ReportColumn(header, comparingType) { ColouringMode = colouringMode });
}

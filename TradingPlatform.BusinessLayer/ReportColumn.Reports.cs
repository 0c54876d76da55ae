using System.Drawing;

namespace TradingPlatform.BusinessLayer;

public partial class ReportColumn
{
    /// <summary>The kind of the column's values (how the reports panel sorts them).</summary>
    public ComparingType ValueType => this.ComparingType;

    /// <summary>How the column's cells are coloured.</summary>
    public ColouringModes ColoringModes => this.ColouringMode;

    /// <summary>The colour of a rising/positive value.</summary>
    public Color UpForeColor { get; set; } = Color.FromArgb(55, 219, 186);

    /// <summary>The colour of a falling/negative value.</summary>
    public Color DownForeColor { get; set; } = Color.FromArgb(235, 96, 47);
}

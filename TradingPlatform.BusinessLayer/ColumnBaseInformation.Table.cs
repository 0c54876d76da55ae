namespace TradingPlatform.BusinessLayer;

public partial class ColumnBaseInformation : IComparable
{
    /// <summary>The caption the table shows (the column's name).</summary>
    public string HeaderText => this.Name;

    /// <summary>Whether the column is an indicator column (the user-added, custom columns are), whose values a
    /// condition can read some bars back.</summary>
    public bool IsIndicatorColumn => this.IsCustom;

    /// <summary>Orders columns by caption.</summary>
    public int CompareTo(object obj) => string.Compare(this.Name, (obj as ColumnBaseInformation)?.Name, StringComparison.CurrentCulture);
}

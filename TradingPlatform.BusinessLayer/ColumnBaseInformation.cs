namespace TradingPlatform.BusinessLayer;

/// <summary>A table column as filters and row alerts know it: its key, value kind, caption and whether the user added it.</summary>
public partial class ColumnBaseInformation
{
    public string Key { get; set; }
    public TableBaseType Type { get; set; }
    public string Name { get; set; }
    public bool IsCustom { get; set; }

    public ColumnBaseInformation()
    { }

    public ColumnBaseInformation(string key, TableBaseType type, string name, bool isCustom = false)
    {
        this.Key = key;
        this.Type = type;
        this.Name = name;
        this.IsCustom = isCustom;
    }

    /// <summary>The column with its value kind given by name (String, Numeric, Double, DateTime).</summary>
    public ColumnBaseInformation(string key, string type, string name, bool isCustom = false)
        : this(key, Enum.TryParse<TableBaseType>(type, true, out var parsed) ? parsed : TableBaseType.String, name, isCustom)
    { }

    public override bool Equals(object obj) => obj is ColumnBaseInformation other && other.Key == this.Key;
    public override int GetHashCode() => this.Key?.GetHashCode() ?? 0;
    public override string ToString() => this.Name;
}

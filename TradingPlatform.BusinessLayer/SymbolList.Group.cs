namespace TradingPlatform.BusinessLayer;

public partial class SymbolList
{
    /// <summary>The folder the list is shown in (sub-folders separated by the path separator); empty for none.</summary>
    public string Group { get; set; }
}

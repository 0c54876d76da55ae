namespace TradingPlatform.BusinessLayer;

public abstract partial class FormattingDescription
{
    /// <summary>The text of the value this description holds (as its ToString shows it).</summary>
    public string GetFormattedData() => this.ToString();
}

namespace TradingPlatform.BusinessLayer;

public abstract partial class FormattingDescription : IFormattingDescription
{
    /// <summary>The text of the value the description holds.</summary>
    public virtual string GetFormattedData() => this.Format(null);
}

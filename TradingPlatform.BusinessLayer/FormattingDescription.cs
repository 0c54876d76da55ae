namespace TradingPlatform.BusinessLayer;

/// <summary>How a report cell's value is shown.</summary>
public abstract partial class FormattingDescription
{
    public abstract string Format(object value);
}

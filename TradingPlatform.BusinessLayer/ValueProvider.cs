namespace TradingPlatform.BusinessLayer;

/// <summary>A value with its text as shown (an indicator's line or label value in a watchlist cell).</summary>
public class ValueProvider
{
    public object Value { get; }
    public string FormattedValue { get; set; }

    public ValueProvider(object value, string formattedValue)
    {
        this.Value = value;
        this.FormattedValue = formattedValue;
    }
}

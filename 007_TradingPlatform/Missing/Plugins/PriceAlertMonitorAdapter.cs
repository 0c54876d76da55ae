namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Adapters;

/// <summary>A price alert's expression read as its symbol, condition and price (the left operand is the symbol's price).</summary>
public class PriceAlertMonitorAdapter : AdditionalInfoEntityAlertMonitorAdapter<Symbol>
{
    public PriceAlertMonitorAdapter(IExpressionContainer expressionContainer)
        : base(expressionContainer)
    { }

    public Symbol Symbol => this.Entity;

    public double Price => this.Value switch
    {
        double d => d,
        null => double.NaN,
        _ => Convert.ToDouble(this.Value, System.Globalization.CultureInfo.InvariantCulture),
    };
}

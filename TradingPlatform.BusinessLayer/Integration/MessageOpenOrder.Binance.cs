namespace TradingPlatform.BusinessLayer.Integration;

using System.Globalization;

public partial class MessageOpenOrder
{
    /// <summary>The order in one line, for logs: id, symbol, side, type, quantity at price, status.</summary>
    public string Format() => string.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3} {4} @ {5} ({6})",
        this.OrderId, this.SymbolId, this.Side, this.OrderTypeId, this.TotalQuantity, this.Price, this.Status);
}

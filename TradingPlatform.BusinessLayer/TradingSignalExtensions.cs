using System.Globalization;

namespace TradingPlatform.BusinessLayer;

/// <summary>What the notification center (046) reads of a trading signal.</summary>
public static class TradingSignalExtensions
{
    /// <summary>The signal's symbol among the connected connections' symbols.</summary>
    public static bool TryFindSymbol(this TradingSignal signal, out Symbol symbol) => signal.TryFindSymbol(out symbol);

    /// <summary>The signal in one line: side, ticker and the prices it gives (in the symbol's format where it is
    /// known), e.g. "Buy EURUSD entry 1.1000 target 1.1050 stop 1.0980".</summary>
    public static string Format(this TradingSignal signal)
    {
        signal.TryFindSymbol(out var symbol);
        string Price(double price) => symbol?.FormatPrice(price) ?? price.ToString(CultureInfo.InvariantCulture);

        var parts = new List<string> { signal.Side.ToString(), signal.Ticker ?? signal.Root };
        foreach (var (name, price) in new[] { ("entry", signal.EntryPrice), ("target", signal.TargetPrice), ("stop", signal.StopPrice) })
        {
            if (!double.IsNaN(price) && price != 0)
                parts.Add($"{name} {Price(price)}");
        }
        return string.Join(" ", parts.Where(p => !string.IsNullOrEmpty(p)));
    }
}

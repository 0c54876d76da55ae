// Stands in for the broker socket client library's Contract: the instrument a request names.
using System.Globalization;

namespace IBApi;

public class Contract
{
    public int ConId { get; set; }
    public string Symbol { get; set; }
    public string SecType { get; set; }
    public string LastTradeDateOrContractMonth { get; set; }
    public double Strike { get; set; }
    public string Right { get; set; }
    public string Multiplier { get; set; }
    public string Exchange { get; set; }
    public string PrimaryExch { get; set; }
    public string Currency { get; set; }
    public string LocalSymbol { get; set; }
    public string TradingClass { get; set; }

    internal IEnumerable<string> Write() => new[]
    {
        ConId.ToString(CultureInfo.InvariantCulture), Symbol, SecType, LastTradeDateOrContractMonth, Strike.ToString(CultureInfo.InvariantCulture),
        Right, Multiplier, Exchange, PrimaryExch, Currency, LocalSymbol, TradingClass
    }.Select(s => s ?? "");

    internal static Contract Read(string[] f, int i) => new()
    {
        ConId = int.Parse(f[i], CultureInfo.InvariantCulture), Symbol = f[i + 1], SecType = f[i + 2], LastTradeDateOrContractMonth = f[i + 3],
        Strike = double.Parse(f[i + 4], CultureInfo.InvariantCulture), Right = f[i + 5], Multiplier = f[i + 6], Exchange = f[i + 7],
        PrimaryExch = f[i + 8], Currency = f[i + 9], LocalSymbol = f[i + 10], TradingClass = f[i + 11]
    };

    public override string ToString() => $"{SecType} {Symbol} {Currency} {Exchange}";
}

using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    public bool IsConnected => this.Connected;

    /// <summary>The connection's symbols (a snapshot).</summary>
    public SymbolsCollection Symbols => new(this.BusinessObjects.Symbols);

    /// <summary>The option expirations of an underlier, from the vendor.</summary>
    public IList<OptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters parameters, Symbol underlier = null)
    {
        if (!this.Connected)
            return new List<OptionSerie>();
        underlier ??= this.BusinessObjects.GetSymbol(parameters.UnderlierId);
        return (this.Vendor.GetOptionSeries(parameters) ?? new List<MessageOptionSerie>())
            .Where(m => m != null)
            .Select(m => new OptionSerie(m, underlier, this))
            .ToList();
    }

    /// <summary>The options (strikes) of one expiration, from the vendor, as the connection's symbols (new ones join them,
    /// as a non-fixed list's look-up does, so the quotes and day bars the vendor sends for them reach them).</summary>
    public IList<Symbol> GetStrikes(GetStrikesRequestParameters parameters)
    {
        if (!this.Connected)
            return new List<Symbol>();
        return (this.Vendor.GetStrikes(parameters) ?? new List<MessageSymbolInfo>())
            .Select(info => this.BusinessObjects.GetSymbol(info.Id) ?? this.BusinessObjects.AddOrUpdate(ToMessageSymbol(info)))
            .ToList();
    }
}

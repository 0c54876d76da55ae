namespace 낙;

using BinanceAPI.Models.Trading;

/// <summary>The per-symbol period loader under its hidden name: the part's SymbolHistoryCache (chunks of the period, pages of the limit).</summary>
internal sealed class 낙낛<T>(SymbolHistoryRequest<T> loader, TimeSpan period, int limit) : SymbolHistoryCache<T>(loader, period, limit)
    where T : IBinanceUniqueObject
{
    public T[] 낿(string symbol, DateTime from, DateTime to, bool forceReload, CancellationToken cancellation)
        => GetItems(symbol, from, to, forceReload, cancellation);
}

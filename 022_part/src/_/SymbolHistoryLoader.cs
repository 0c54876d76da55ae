/*
 * Loads history items of one type symbol by symbol through a period-based loader. It then returns
 * all collected items ordered by their time. Symbols come from the cache, filtered by the
 * request's names (a null list means every symbol), and are sorted by SymbolsComparer when it is
 * set. Progress and a per-symbol callback are reported after each symbol.
 */
namespace 낙;

using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using 낗;

internal class SymbolHistoryLoader<T>(
    VendorContext context,
    SymbolHistoryRequest<T> loader,
    int limit) : IBinanceHistoryLoader<T>
    where T : IBinanceUniqueObject
{
    private readonly 낙낛<T> periodLoader = new(loader, context.Settings.UserTradesLoadingPeriod, limit);

    public IComparer<BinanceSymbol>? SymbolsComparer
    {
        get
        {
            return field;
        }
        init;
    }

    public bool AllowSingleSymbolLoading => true;

    public IEnumerable<T> Load(BinanceHistoryLoadingParameters request)
    {
        List<BinanceSymbol> symbols = [.. context.Cache.Symbols.Values
            .Where(symbol => request.SymbolIds == null || request.SymbolIds.Contains(symbol.Name))];

        if (SymbolsComparer is not null)
        {
            symbols.Sort(SymbolsComparer);
        }

        int count = symbols.Count;

        List<T> items = [];

        for (int index = 0; index < count; ++index)
        {
            T[]? loaded = null;

            // Progress is computed before loading, so it counts this symbol as done. For example,
            // with 4 symbols, index 1 gives 50.
            float progress = (index + 1) * 100f / count;

            try
            {
                // Breaking here still runs the finally block, so progress is reported, but the
                // callback for this symbol is skipped.
                if (request.CancellationToken.IsCancellationRequested)
                {
                    break;
                }

                string symbolName = symbols[index].Name;

                loaded = periodLoader.낿(symbolName, request.From, request.To, request.ForceReload, request.CancellationToken);
            }
            catch { }
            finally
            {
                request.Progress?.Report(progress);
            }

            // A symbol whose load threw still triggers the callback, with null. The completion
            // flag is true only on the last symbol, so a cancelled run never sends it.
            request.Callback?.Invoke(loaded?.OfType<IBinanceUniqueObject>().ToList(), progress == 100f);

            if (loaded is not null)
            {
                items.AddRange(loaded);
            }
        }

        return [.. items.OrderBy(item => item.Time).OfType<T>()];
    }
}

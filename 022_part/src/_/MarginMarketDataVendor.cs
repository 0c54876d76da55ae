/*
 * Fetches every cross-margin pair from the margin market data client, stores their symbols in the
 * shared cache, then returns the symbol list built by the spot vendor it extends. A request error
 * or a null result throws InvalidOperationException before the cache is touched.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using TradingPlatform.BusinessLayer.Integration;
using 낙;

namespace 낗;

internal class MarginMarketDataVendor(StreamConnectionManager.Models.StreamConnectionManagerConfig config) : SpotMarketDataVendor(config)
{
    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        if (!(ApiClient is IBinanceMarginMarketDataClient client))
        {
            throw new InvalidOperationException(a.co.냎낔());
        }

        var 원격시그널 = client.GetAllCrossMarginPairsAsync(BinanceRequestPriority.Medium, token);
        var 결과 = BinanceResponseExtensions.GetResult(원격시그널, out var 오류);

        if (오류 != null) { throw new InvalidOperationException(오류.ToString()); }

        if (결과 == null)
        {
            throw new InvalidOperationException("API가 데이터를 반환하지 않았습니다.");
        }

        // The set is replaced whole, and before the base call, so it is in place while the symbol
        // list is built.
        Context.Cache.CrossMarginPairs = new HashSet<string>(결과.Select(p => p.Symbol));

        return base.GetSymbols(token);
    }
}

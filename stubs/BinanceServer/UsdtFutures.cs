// Stands in for the exchange's USDT-M futures REST API (/fapi, /futures/data) for tests: the USDT-quoted symbols of
// the market state as perpetual contracts, their book, candles, 24-hour statistics, mark price and funding computed
// from the same state as the spot routes. On 127.0.0.1 (the server's own listener).
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Http;
using static BinanceServer.MarketState;

namespace BinanceServer;

public sealed partial class BinanceTestServer
{
    /// <summary>Funding is settled every 8 hours; the rate of a symbol is fixed (0.01%).</summary>
    public const long FundingIntervalMs = 8 * 3_600_000L;
    public const decimal FundingRate = 0.0001m;

    /// <summary>The symbols the USDT-M market lists: those quoted in USDT.</summary>
    private IEnumerable<SymbolInfo> UsdtFuturesSymbols => Market.Symbols.Values.Where(s => s.QuoteAsset == "USDT");

    private SymbolInfo UsdtFuturesSymbol(string symbol)
        => UsdtFuturesSymbols.FirstOrDefault(s => s.Symbol == symbol) ?? throw new ApiError(400, -1121, "Invalid symbol.");

    /// <summary>The mark price: the mid of the book.</summary>
    public decimal MarkPrice(SymbolInfo s) => s.Mid;

    private void MapUsdtFutures()
    {
        Rest("GET", "/fapi/v1/ping", 1, _ => new JsonObject());
        Rest("GET", "/fapi/v1/exchangeInfo", 1, _ => UsdtFuturesExchangeInfo());
        Rest("GET", "/fapi/v1/depth", 5, ctx => { UsdtFuturesSymbol(ctx.Request.Query["symbol"]); return Depth(ctx); });
        Rest("GET", "/fapi/v1/klines", 5, ctx => { UsdtFuturesSymbol(ctx.Request.Query["symbol"]); return Klines(ctx); });
        Rest("GET", "/fapi/v1/ticker/24hr", 40, _ => new JsonArray(UsdtFuturesSymbols.Select(s => Ticker24h(s)).ToArray()));
        Rest("GET", "/fapi/v1/ticker/price", 2, _ => new JsonArray(UsdtFuturesSymbols.Select(s => (JsonNode)new JsonObject { ["symbol"] = s.Symbol, ["price"] = D(s.Mid), ["time"] = Now }).ToArray()));
        Rest("GET", "/fapi/v1/ticker/bookTicker", 2, _ => new JsonArray(UsdtFuturesSymbols.Select(s => BookTicker(s)).ToArray()));
        Rest("GET", "/fapi/v1/premiumIndex", 1, _ => new JsonArray(UsdtFuturesSymbols.Select(s => PremiumIndex(s)).ToArray()));
        Rest("GET", "/fapi/v1/fundingRate", 1, ctx => FundingRates(ctx, UsdtFuturesSymbol));
        Rest("GET", "/futures/data/openInterestHist", 1, ctx => OpenInterestHistory(ctx));
    }

    private JsonNode UsdtFuturesExchangeInfo() => new JsonObject
    {
        ["timezone"] = "UTC",
        ["serverTime"] = Now,
        ["rateLimits"] = new JsonArray(new JsonObject { ["rateLimitType"] = "REQUEST_WEIGHT", ["interval"] = "MINUTE", ["intervalNum"] = 1, ["limit"] = 2400 }),
        ["assets"] = new JsonArray(UsdtFuturesSymbols.Select(s => s.QuoteAsset).Distinct().Select(a => (JsonNode)new JsonObject { ["asset"] = a, ["marginAvailable"] = true }).ToArray()),
        ["symbols"] = new JsonArray(UsdtFuturesSymbols.Select(s => (JsonNode)new JsonObject
        {
            ["symbol"] = s.Symbol,
            ["pair"] = s.Symbol,
            ["contractType"] = "PERPETUAL",
            ["deliveryDate"] = 4133404800000,
            ["onboardDate"] = 1569398400000,
            ["status"] = "TRADING",
            ["baseAsset"] = s.BaseAsset,
            ["quoteAsset"] = s.QuoteAsset,
            ["marginAsset"] = s.QuoteAsset,
            ["pricePrecision"] = 2,
            ["quantityPrecision"] = 3,
            ["baseAssetPrecision"] = 8,
            ["quotePrecision"] = 8,
            ["underlyingType"] = "COIN",
            ["orderTypes"] = new JsonArray("LIMIT", "MARKET", "STOP", "STOP_MARKET", "TAKE_PROFIT", "TAKE_PROFIT_MARKET", "TRAILING_STOP_MARKET"),
            ["timeInForce"] = new JsonArray("GTC", "IOC", "FOK", "GTX", "GTD"),
            ["filters"] = new JsonArray(
                new JsonObject { ["filterType"] = "PRICE_FILTER", ["minPrice"] = D(s.Tick), ["maxPrice"] = D(s.Mid * 100), ["tickSize"] = D(s.Tick) },
                new JsonObject { ["filterType"] = "LOT_SIZE", ["minQty"] = D(s.Step * 100), ["maxQty"] = "1000", ["stepSize"] = D(s.Step * 100) },
                new JsonObject { ["filterType"] = "MARKET_LOT_SIZE", ["minQty"] = D(s.Step * 100), ["maxQty"] = "100", ["stepSize"] = D(s.Step * 100) }),
        }).ToArray()),
    };

    private JsonNode BookTicker(SymbolInfo s)
    {
        var (bid, bidQty) = Market.Level(s, true, 0);
        var (ask, askQty) = Market.Level(s, false, 0);
        return new JsonObject { ["symbol"] = s.Symbol, ["bidPrice"] = D(bid), ["bidQty"] = D(bidQty), ["askPrice"] = D(ask), ["askQty"] = D(askQty), ["time"] = Now };
    }

    private JsonNode PremiumIndex(SymbolInfo s)
    {
        var now = Now;
        return new JsonObject
        {
            ["symbol"] = s.Symbol, ["markPrice"] = D(MarkPrice(s)), ["indexPrice"] = D(s.Mid), ["estimatedSettlePrice"] = D(s.Mid),
            ["lastFundingRate"] = D(FundingRate), ["interestRate"] = "0.0001", ["nextFundingTime"] = (now / FundingIntervalMs + 1) * FundingIntervalMs, ["time"] = now,
        };
    }

    /// <summary>The funding settlements (every 8 hours) of the range, oldest first, at most limit.</summary>
    private JsonNode FundingRates(HttpContext ctx, Func<string, SymbolInfo> contract)
    {
        var s = contract(ctx.Request.Query["symbol"]);
        var end = long.TryParse(ctx.Request.Query["endTime"], out var en) ? en : Now;
        var limit = int.TryParse(ctx.Request.Query["limit"], out var l) ? Math.Clamp(l, 1, 1000) : 100;
        var start = long.TryParse(ctx.Request.Query["startTime"], out var st) ? st : end - limit * FundingIntervalMs;
        var rates = new JsonArray();
        for (var t = (start + FundingIntervalMs - 1) / FundingIntervalMs * FundingIntervalMs; t <= end && rates.Count < limit; t += FundingIntervalMs)
            rates.Add(new JsonObject { ["symbol"] = s.Symbol, ["fundingTime"] = t, ["fundingRate"] = D(FundingRate), ["markPrice"] = D(PriceAt(s, t)) });
        return rates;
    }

    /// <summary>The open interest at each period boundary of the range: the bar's volume there times 10.</summary>
    private JsonNode OpenInterestHistory(HttpContext ctx)
    {
        var s = UsdtFuturesSymbol(ctx.Request.Query["symbol"]);
        var period = IntervalMs(ctx.Request.Query["period"]);
        if (period == 0)
            throw new ApiError(400, -1120, "Invalid period.");
        var end = long.TryParse(ctx.Request.Query["endTime"], out var en) ? en : Now;
        var limit = int.TryParse(ctx.Request.Query["limit"], out var l) ? Math.Clamp(l, 1, 500) : 30;
        var start = long.TryParse(ctx.Request.Query["startTime"], out var st) ? st : end - (limit - 1) * period;
        return new JsonArray(Market.Bars(s, period, start, end, limit).Select(b => (JsonNode)new JsonObject
        {
            ["symbol"] = s.Symbol, ["sumOpenInterest"] = D(b.Volume * 10), ["sumOpenInterestValue"] = D(b.Volume * 10 * b.Close), ["timestamp"] = b.OpenTime,
        }).ToArray());
    }

    private decimal PriceAt(SymbolInfo s, long timeMs) => Market.PriceAt(s, timeMs, 3_600_000);
}

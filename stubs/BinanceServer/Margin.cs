// Stands in for the exchange's cross margin REST API (/sapi/v1/margin, signed) for tests: the cross margin pairs, the
// margin account (its assets as the account's balances, with what it owes), an empty isolated margin account, listen
// tokens (their streams subscribed on the WebSocket API), margin orders settled against the balances as spot orders
// are (a borrowing side effect first lends what the order lacks; mended: their fills and cancels pushed to the listen-token
// stream as spot's are), loans and repayments, and the order and trade history (a filled order is one trade). On 127.0.0.1 (the server's own listener).
using System.Collections.Concurrent;
using System.Text.Json.Nodes;
using static BinanceServer.MarketState;

namespace BinanceServer;

public sealed partial class BinanceTestServer
{
    private const string MarginMarket = "margin";
    private readonly ConcurrentDictionary<string, Account> listenTokens = new(StringComparer.Ordinal);
    private long nextTranId;

    /// <summary>The symbols tradable on cross margin.</summary>
    public HashSet<string> CrossMarginPairs { get; } = new(StringComparer.Ordinal) { "BTCUSDT" };

    private void MapMargin()
    {
        Rest("GET", "/sapi/v1/margin/allPairs", 1, _ => new JsonArray(Market.Symbols.Values.Where(s => CrossMarginPairs.Contains(s.Symbol)).Select(s => (JsonNode)new JsonObject
        {
            ["id"] = s.Symbol.GetHashCode() & 0xffff, ["symbol"] = s.Symbol, ["base"] = s.BaseAsset, ["quote"] = s.QuoteAsset,
            ["isMarginTrade"] = true, ["isBuyAllowed"] = true, ["isSellAllowed"] = true,
        }).ToArray()));
        Rest("GET", "/sapi/v1/margin/account", 10, ctx => Signed(ctx, (a, _) => MarginAccount(a)));
        Rest("GET", "/sapi/v1/margin/isolated/account", 10, ctx => Signed(ctx, (_, _) => new JsonObject
        {
            ["assets"] = new JsonArray(), ["totalAssetOfBtc"] = "0", ["totalLiabilityOfBtc"] = "0", ["totalNetAssetOfBtc"] = "0",
        }));
        Rest("GET", "/sapi/v1/margin/isolated/allPairs", 10, ctx => Signed(ctx, (_, _) => new JsonArray()));
        Rest("POST", "/sapi/v1/userListenToken", 1, ctx => ApiKeyed(ctx, a =>
        {
            var token = Convert.ToHexString(Guid.NewGuid().ToByteArray()).ToLowerInvariant();
            listenTokens[token] = a;
            return new JsonObject { ["token"] = token, ["expirationTime"] = Now + 24 * 3_600_000L };
        }));
        Rest("GET", "/sapi/v1/margin/openOrders", 10, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, MarginMarket, false, TradingState.Get(p, "symbol")).Select(o => (JsonNode)MarginOrder(o)).ToArray())));
        Rest("GET", "/sapi/v1/margin/order", 10, ctx => Signed(ctx, (a, p) => MarginOrder(Trading.QueryOrder(a, MarginMarket, p))));
        Rest("POST", "/sapi/v1/margin/order", 6, ctx => Signed(ctx, (a, p) => MarginOrder(PushSpotUserData(a, Trading.NewOrder(a, MarginMarket, p, Now, false)))));
        Rest("POST", "/sapi/v1/margin/loan", 100, ctx => Signed(ctx, (a, p) => Transaction(p, (asset, amount) => Trading.Borrow(a, asset, amount))));
        Rest("POST", "/sapi/v1/margin/repay", 100, ctx => Signed(ctx, (a, p) => Transaction(p, (asset, amount) => Trading.Repay(a, asset, amount))));
        Rest("GET", "/sapi/v1/margin/allOrders", 10, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.History(a, MarginMarket, p, false).Select(o => (JsonNode)MarginOrder(o)).ToArray())));
        Rest("GET", "/sapi/v1/margin/myTrades", 10, ctx => Signed(ctx, (a, p) => AccountTrades(a, MarginMarket, p)));
        Rest("DELETE", "/sapi/v1/margin/order", 10, ctx => Signed(ctx, (a, p) => MarginOrder(PushSpotUserData(a, Trading.CancelOrder(a, MarginMarket, p, Now, false)))));
    }

    /// <summary>The account's fills on a market (one per filled order, at its average price), as myTrades lists them.</summary>
    private JsonArray AccountTrades(Account a, string market, Dictionary<string, string> p) => new(Trading.History(a, market, p, true).Select(o => (JsonNode)new JsonObject
    {
        ["symbol"] = o.Symbol, ["id"] = o.OrderId, ["orderId"] = o.OrderId, ["price"] = D(o.QuoteQuantity / o.ExecutedQuantity),
        ["qty"] = D(o.ExecutedQuantity), ["quoteQty"] = D(o.QuoteQuantity), ["commission"] = "0", ["commissionAsset"] = Trading.GetSymbol(o.Symbol).QuoteAsset,
        ["time"] = o.UpdateTime, ["isBuyer"] = o.Side == "BUY", ["isMaker"] = false, ["isBestMatch"] = true, ["isIsolated"] = false,
    }).ToArray());

    /// <summary>A loan or repayment of the cross margin account (the isolated accounts are empty here).</summary>
    private JsonNode Transaction(Dictionary<string, string> p, Action<string, decimal> apply)
    {
        if (string.Equals(TradingState.Get(p, "isIsolated"), "true", StringComparison.OrdinalIgnoreCase))
            throw new ApiError(400, -11001, "Isolated margin account does not exist.");
        var asset = TradingState.Get(p, "asset") ?? throw new ApiError(400, -1102, "Mandatory parameter 'asset' was not sent, was empty/null, or malformed.");
        var amount = TradingState.Dec(p, "amount") ?? throw new ApiError(400, -1102, "Mandatory parameter 'amount' was not sent, was empty/null, or malformed.");
        if (amount <= 0)
            throw new ApiError(400, -3041, "Amount must be positive.");
        apply(asset, amount);
        return new JsonObject { ["tranId"] = Interlocked.Increment(ref nextTranId) };
    }

    private static JsonObject MarginOrder(ServerOrder o)
    {
        var order = SpotOrder(o);
        order["isIsolated"] = false;
        return order;
    }

    /// <summary>The assets' value in BTC at the mids (BTC itself, or through the asset's BTC or USDT pair).</summary>
    private decimal InBtc(string asset, decimal amount)
    {
        if (asset == "BTC")
            return amount;
        if (Market.Symbols.TryGetValue(asset + "BTC", out var direct))
            return amount * direct.Mid;
        return Market.Symbols.TryGetValue("BTC" + asset, out var inverse) ? amount / inverse.Mid : 0;
    }

    private JsonNode MarginAccount(Account a)
    {
        lock (Trading.Lock)
        {
            var total = a.Balances.Sum(b => InBtc(b.Key, b.Value.Free + b.Value.Locked));
            var owed = a.Balances.Sum(b => InBtc(b.Key, b.Value.Borrowed));
            return new JsonObject
            {
                ["borrowEnabled"] = true, ["tradeEnabled"] = true, ["transferEnabled"] = true, ["marginLevel"] = "999",
                ["totalAssetOfBtc"] = D(total), ["totalLiabilityOfBtc"] = D(owed), ["totalNetAssetOfBtc"] = D(total - owed),
                ["userAssets"] = new JsonArray(a.Balances.Select(b => (JsonNode)new JsonObject
                {
                    ["asset"] = b.Key, ["free"] = D(b.Value.Free), ["locked"] = D(b.Value.Locked), ["borrowed"] = D(b.Value.Borrowed), ["interest"] = "0",
                    ["netAsset"] = D(b.Value.Free + b.Value.Locked - b.Value.Borrowed),
                }).ToArray()),
            };
        }
    }
}

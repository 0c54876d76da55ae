// Stands in for the exchange's USDT-M futures account and trading REST API (/fapi, signed) for tests: listen keys,
// the account's USDT wallet and its positions (one-way mode, cross margin, leverage 20 unless changed), leverage
// brackets, the position mode, symbol configuration, orders (placed, filled against the book, cancelled, queried).
// A fill moves the symbol's position (average entry price; a reducing fill realises its profit into the wallet);
// an order needs its initial margin free. On 127.0.0.1 (the server's own listener).
using System.Collections.Concurrent;
using System.Text.Json.Nodes;
using static BinanceServer.MarketState;

namespace BinanceServer;

public sealed class FuturesPosition
{
    public decimal Amount { get; set; }
    public decimal EntryPrice { get; set; }
    public int Leverage { get; set; } = 20;
    public long UpdateTime { get; set; }
}

public sealed partial class BinanceTestServer
{
    private const string UmMarket = "um";
    private readonly ConcurrentDictionary<string, Account> listenKeys = new(StringComparer.Ordinal);
    private readonly ConcurrentDictionary<Account, ConcurrentDictionary<string, FuturesPosition>> positions = new();

    private bool IsListenKey(string name) => name != null && listenKeys.ContainsKey(name);

    /// <summary>The account's USDT-M position in a symbol (flat until a fill).</summary>
    public FuturesPosition Position(Account account, string symbol)
        => positions.GetOrAdd(account, _ => new(StringComparer.Ordinal)).GetOrAdd(symbol, _ => new FuturesPosition());

    private void MapUsdtFuturesTrading()
    {
        Rest("POST", "/fapi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a =>
        {
            var key = Convert.ToHexString(Guid.NewGuid().ToByteArray()).ToLowerInvariant();
            listenKeys[key] = a;
            return new JsonObject { ["listenKey"] = key };
        }));
        Rest("PUT", "/fapi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a => KnownListenKey(ctx.Request.Query["listenKey"], a)));
        Rest("DELETE", "/fapi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a =>
        {
            KnownListenKey(ctx.Request.Query["listenKey"], a);
            listenKeys.TryRemove(ctx.Request.Query["listenKey"].ToString(), out _);
            return new JsonObject();
        }));
        Rest("GET", "/fapi/v2/account", 5, ctx => Signed(ctx, (a, _) => UmAccount(a)));
        Rest("GET", "/fapi/v1/apiReferral/ifNewUser", 1, ctx => Signed(ctx, (a, p) => new JsonObject
        {
            ["brokerId"] = TradingState.Get(p, "brokerId"), ["rebateWorking"] = false, ["ifNewUser"] = Trading.OrderCount(a) == 0,
        }));
        Rest("GET", "/fapi/v2/positionRisk", 5, ctx => Signed(ctx, (a, p) => new JsonArray(UsdtFuturesSymbols
            .Where(s => TradingState.Get(p, "symbol") is not { } only || only == s.Symbol).Select(s => UmPosition(a, s)).ToArray())));
        Rest("GET", "/fapi/v1/leverageBracket", 1, ctx => Signed(ctx, (_, _) => new JsonArray(UsdtFuturesSymbols.Select(s => (JsonNode)new JsonObject
        {
            ["symbol"] = s.Symbol,
            ["brackets"] = new JsonArray(
                new JsonObject { ["bracket"] = 1, ["initialLeverage"] = 125, ["notionalCap"] = 50000, ["notionalFloor"] = 0, ["maintMarginRatio"] = 0.004, ["cum"] = 0 },
                new JsonObject { ["bracket"] = 2, ["initialLeverage"] = 100, ["notionalCap"] = 250000, ["notionalFloor"] = 50000, ["maintMarginRatio"] = 0.005, ["cum"] = 50 }),
        }).ToArray())));
        Rest("GET", "/fapi/v1/positionSide/dual", 30, ctx => Signed(ctx, (_, _) => new JsonObject { ["dualSidePosition"] = false }));
        Rest("GET", "/fapi/v1/symbolConfig", 5, ctx => Signed(ctx, (a, p) => new JsonArray(UsdtFuturesSymbols
            .Where(s => TradingState.Get(p, "symbol") is not { } only || only == s.Symbol).Select(s => (JsonNode)new JsonObject
            {
                ["symbol"] = s.Symbol, ["marginType"] = "CROSSED", ["isAutoAddMargin"] = "false", ["leverage"] = Position(a, s.Symbol).Leverage, ["maxNotionalValue"] = "50000",
            }).ToArray())));
        Rest("GET", "/fapi/v1/openOrders", 1, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, UmMarket, false, TradingState.Get(p, "symbol")).Select(o => (JsonNode)UmOrder(o)).ToArray())));
        // conditional (algo) orders: this server takes none, so the account's list holds only those it has
        Rest("GET", "/fapi/v1/openAlgoOrders", 1, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, UmMarket, true, TradingState.Get(p, "symbol")).Select(o => (JsonNode)UmOrder(o)).ToArray())));
        Rest("GET", "/fapi/v1/order", 1, ctx => Signed(ctx, (a, p) => UmOrder(Trading.QueryOrder(a, UmMarket, p))));
        Rest("POST", "/fapi/v1/order", 1, ctx => Signed(ctx, (a, p) => UmOrder(NewUmOrder(a, p))));
        Rest("DELETE", "/fapi/v1/order", 1, ctx => Signed(ctx, (a, p) => UmOrder(Trading.CancelOrder(a, UmMarket, p, Now, false))));
    }

    private JsonNode ApiKeyed(Microsoft.AspNetCore.Http.HttpContext ctx, Func<Account, JsonNode> handler)
        => Trading.TryGetAccount(ctx.Request.Headers["X-MBX-APIKEY"].ToString(), out var account)
            ? handler(account)
            : throw new ApiError(401, -2015, "Invalid API-key, IP, or permissions for action.");

    private JsonNode KnownListenKey(string key, Account account)
        => key != null && listenKeys.TryGetValue(key, out var owner) && owner == account ? new JsonObject() : throw new ApiError(400, -1125, "This listenKey does not exist.");

    /// <summary>
    /// A new order: plain LIMIT and MARKET orders only. Its initial margin (quantity x price / leverage) must fit in
    /// the wallet's available balance; a crossing one fills at the best price and moves the position.
    /// </summary>
    private ServerOrder NewUmOrder(Account account, Dictionary<string, string> p)
    {
        var s = UsdtFuturesSymbol(TradingState.Get(p, "symbol"));
        var quantity = TradingState.Dec(p, "quantity") ?? 0;
        var price = TradingState.Dec(p, "price") ?? (TradingState.Get(p, "side") == "BUY" ? Market.BestAsk(s) : Market.BestBid(s));
        lock (Trading.Lock)
        {
            if (quantity * price / Position(account, s.Symbol).Leverage > AvailableBalance(account))
                throw new ApiError(400, -2019, "Margin is insufficient.");
        }

        var order = Trading.NewOrder(account, UmMarket, p, Now, false);
        lock (Trading.Lock)
        {
            if (order.Status == "FILLED")
                ApplyFill(account, s, order);
        }
        if (order.Status == "FILLED")
            PushAccountUpdate(account, s, "ORDER");
        return order;
    }

    private void ApplyFill(Account account, SymbolInfo s, ServerOrder order)
    {
        var position = Position(account, s.Symbol);
        var fillPrice = order.QuoteQuantity / order.ExecutedQuantity;
        var signed = order.Side == "BUY" ? order.ExecutedQuantity : -order.ExecutedQuantity;
        if (position.Amount == 0 || Math.Sign(position.Amount) == Math.Sign(signed))
        {
            position.EntryPrice = (position.EntryPrice * Math.Abs(position.Amount) + fillPrice * Math.Abs(signed)) / (Math.Abs(position.Amount) + Math.Abs(signed));
            position.Amount += signed;
        }
        else
        {
            var closed = Math.Min(Math.Abs(position.Amount), Math.Abs(signed));
            Wallet(account).Free += closed * (fillPrice - position.EntryPrice) * Math.Sign(position.Amount);
            position.Amount += signed;
            if (position.Amount == 0)
                position.EntryPrice = 0;
            else if (Math.Sign(position.Amount) == Math.Sign(signed))
                position.EntryPrice = fillPrice;
        }
        position.UpdateTime = order.UpdateTime;
    }

    /// <summary>The user-data event of a changed account: its wallet and the symbol's position, to its listen keys' streams.</summary>
    private void PushAccountUpdate(Account account, SymbolInfo s, string reason)
    {
        JsonNode update;
        lock (Trading.Lock)
        {
            var position = Position(account, s.Symbol);
            update = new JsonObject
            {
                ["e"] = "ACCOUNT_UPDATE", ["E"] = Now, ["T"] = position.UpdateTime,
                ["a"] = new JsonObject
                {
                    ["m"] = reason,
                    ["B"] = new JsonArray(new JsonObject { ["a"] = "USDT", ["wb"] = D(Wallet(account).Free), ["cw"] = D(Wallet(account).Free), ["bc"] = "0" }),
                    ["P"] = new JsonArray(new JsonObject
                    {
                        ["s"] = s.Symbol, ["pa"] = D(position.Amount), ["ep"] = D(position.EntryPrice), ["cr"] = "0", ["up"] = D(UnrealizedProfit(account, s)),
                        ["mt"] = "cross", ["iw"] = "0", ["ps"] = "BOTH",
                    }),
                },
            };
        }
        Push(listenKeys.Where(k => k.Value == account).Select(k => k.Key), update);
    }

    private Balance Wallet(Account account)
    {
        var balances = account.Wallet(UmMarket);
        if (!balances.TryGetValue("USDT", out var wallet))
            balances["USDT"] = wallet = new Balance();
        return wallet;
    }

    private decimal UnrealizedProfit(Account account, SymbolInfo s)
    {
        var position = Position(account, s.Symbol);
        return position.Amount * (MarkPrice(s) - position.EntryPrice);
    }

    private decimal InitialMargin(Account account)
        => UsdtFuturesSymbols.Sum(s => Math.Abs(Position(account, s.Symbol).Amount) * MarkPrice(s) / Position(account, s.Symbol).Leverage)
           + Trading.OpenOrders(account, UmMarket, false, null).Sum(o => o.Quantity * o.Price / Position(account, o.Symbol).Leverage);

    private decimal AvailableBalance(Account account)
        => Wallet(account).Free + UsdtFuturesSymbols.Sum(s => UnrealizedProfit(account, s)) - InitialMargin(account);

    private JsonNode UmAccount(Account account)
    {
        lock (Trading.Lock)
        {
            var wallet = Wallet(account).Free;
            var unrealized = UsdtFuturesSymbols.Sum(s => UnrealizedProfit(account, s));
            var initial = InitialMargin(account);
            var available = AvailableBalance(account);
            return new JsonObject
            {
                ["feeTier"] = 0, ["canTrade"] = true, ["updateTime"] = Now, ["multiAssetsMargin"] = false,
                ["totalInitialMargin"] = D(initial), ["totalMaintMargin"] = D(initial / 5), ["totalWalletBalance"] = D(wallet),
                ["totalUnrealizedProfit"] = D(unrealized), ["totalMarginBalance"] = D(wallet + unrealized), ["availableBalance"] = D(available),
                ["assets"] = new JsonArray(new JsonObject
                {
                    ["asset"] = "USDT", ["walletBalance"] = D(wallet), ["unrealizedProfit"] = D(unrealized), ["marginBalance"] = D(wallet + unrealized),
                    ["initialMargin"] = D(initial), ["maintMargin"] = D(initial / 5), ["availableBalance"] = D(available), ["maxWithdrawAmount"] = D(available),
                    ["crossWalletBalance"] = D(wallet), ["marginAvailable"] = true, ["updateTime"] = Now,
                }),
                ["positions"] = new JsonArray(UsdtFuturesSymbols.Select(s => UmPosition(account, s)).ToArray()),
            };
        }
    }

    private JsonNode UmPosition(Account account, SymbolInfo s)
    {
        var position = Position(account, s.Symbol);
        return new JsonObject
        {
            ["symbol"] = s.Symbol, ["positionAmt"] = D(position.Amount), ["entryPrice"] = D(position.EntryPrice), ["markPrice"] = D(MarkPrice(s)),
            ["unRealizedProfit"] = D(UnrealizedProfit(account, s)), ["liquidationPrice"] = "0", ["leverage"] = position.Leverage.ToString(),
            ["marginType"] = "cross", ["isolatedMargin"] = "0", ["positionSide"] = "BOTH", ["maxNotionalValue"] = "50000", ["updateTime"] = position.UpdateTime,
        };
    }

    private static JsonObject UmOrder(ServerOrder o) => new()
    {
        ["orderId"] = o.OrderId, ["symbol"] = o.Symbol, ["status"] = o.Status, ["clientOrderId"] = o.ClientOrderId, ["price"] = D(o.Price),
        ["avgPrice"] = D(o.ExecutedQuantity == 0 ? 0 : o.QuoteQuantity / o.ExecutedQuantity), ["origQty"] = D(o.Quantity), ["executedQty"] = D(o.ExecutedQuantity),
        ["cumQuote"] = D(o.QuoteQuantity), ["timeInForce"] = o.TimeInForce, ["type"] = o.Type, ["origType"] = o.Type, ["reduceOnly"] = false, ["closePosition"] = false,
        ["side"] = o.Side, ["positionSide"] = "BOTH", ["stopPrice"] = D(o.StopPrice), ["workingType"] = "CONTRACT_PRICE", ["priceProtect"] = false,
        ["time"] = o.Time, ["updateTime"] = o.UpdateTime,
    };
}

// Stands in for the exchange's COIN-M futures REST API (/dapi) for tests: the USD-quoted symbols of the market state as
// inverse perpetual contracts (100 USD each, margined and settled in the base coin), their book, candles, statistics,
// mark price and funding, and the account (signed): listen keys, the coin wallet, positions (one-way, cross, leverage
// 20), leverage brackets, position mode, orders. An order needs its initial margin (contracts x 100 / price / leverage,
// in coin) free; a fill moves the position (entry price averaged over the contracts' coin values). On 127.0.0.1.
using System.Text.Json.Nodes;
using static BinanceServer.MarketState;

namespace BinanceServer;

public sealed partial class BinanceTestServer
{
    private const string CmMarket = "dapi";
    public const decimal CoinContractSize = 100m;

    /// <summary>
    /// The contract status the COIN-M exchange info reports; the exchange says "TRADING", a test can make it send the
    /// text the vendor compares with (its hidden string's marker).
    /// </summary>
    public string CoinContractStatus { get; set; } = "TRADING";

    /// <summary>The events route ("fs") of a portfolio-margin COIN-M account update; a test can make it the vendor's marker.</summary>
    public string PortfolioEventsRoute { get; set; } = "CM";

    private IEnumerable<SymbolInfo> CoinFuturesSymbols => Market.Symbols.Values.Where(s => s.QuoteAsset == "USD");

    private SymbolInfo CoinFuturesSymbol(string symbol)
        => CoinFuturesSymbols.FirstOrDefault(s => s.Symbol == symbol) ?? throw new ApiError(400, -1121, "Invalid symbol.");

    private void MapCoinFutures()
    {
        Rest("GET", "/dapi/v1/ping", 1, _ => new JsonObject());
        Rest("GET", "/dapi/v1/exchangeInfo", 1, _ => CoinFuturesExchangeInfo());
        Rest("GET", "/dapi/v1/depth", 5, ctx => { CoinFuturesSymbol(ctx.Request.Query["symbol"]); return Depth(ctx); });
        Rest("GET", "/dapi/v1/klines", 5, ctx => { CoinFuturesSymbol(ctx.Request.Query["symbol"]); return Klines(ctx); });
        Rest("GET", "/dapi/v1/ticker/24hr", 40, _ => new JsonArray(CoinFuturesSymbols.Select(s => Ticker24h(s)).ToArray()));
        Rest("GET", "/dapi/v1/ticker/price", 2, _ => new JsonArray(CoinFuturesSymbols.Select(s => (JsonNode)new JsonObject { ["symbol"] = s.Symbol, ["ps"] = s.BaseAsset + s.QuoteAsset, ["price"] = D(s.Mid), ["time"] = Now }).ToArray()));
        Rest("GET", "/dapi/v1/ticker/bookTicker", 2, _ => new JsonArray(CoinFuturesSymbols.Select(s => BookTicker(s)).ToArray()));
        Rest("GET", "/dapi/v1/premiumIndex", 10, _ => new JsonArray(CoinFuturesSymbols.Select(s => PremiumIndex(s)).ToArray()));
        Rest("GET", "/dapi/v1/fundingRate", 1, ctx => FundingRates(ctx, CoinFuturesSymbol));

        Rest("POST", "/dapi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a =>
        {
            var key = Convert.ToHexString(Guid.NewGuid().ToByteArray()).ToLowerInvariant();
            listenKeys[key] = a;
            return new JsonObject { ["listenKey"] = key };
        }));
        Rest("PUT", "/dapi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a => KnownListenKey(ctx.Request.Query["listenKey"], a)));
        Rest("DELETE", "/dapi/v1/listenKey", 1, ctx => ApiKeyed(ctx, a =>
        {
            KnownListenKey(ctx.Request.Query["listenKey"], a);
            listenKeys.TryRemove(ctx.Request.Query["listenKey"].ToString(), out _);
            return new JsonObject();
        }));
        Rest("GET", "/dapi/v1/account", 5, ctx => Signed(ctx, (a, _) => CmAccount(a)));
        Rest("GET", "/dapi/v1/positionRisk", 1, ctx => Signed(ctx, (a, _) => new JsonArray(CoinFuturesSymbols.Select(s => CmPosition(a, s)).ToArray())));
        Rest("GET", "/dapi/v2/leverageBracket", 1, ctx => Signed(ctx, (_, _) => new JsonArray(CoinFuturesSymbols.Select(s => (JsonNode)new JsonObject
        {
            ["symbol"] = s.Symbol,
            ["brackets"] = new JsonArray(new JsonObject { ["bracket"] = 1, ["initialLeverage"] = 125, ["qtyCap"] = 5, ["qtylFloor"] = 0, ["maintMarginRatio"] = 0.004, ["cum"] = 0 }),
        }).ToArray())));
        Rest("GET", "/dapi/v1/positionSide/dual", 30, ctx => Signed(ctx, (_, _) => new JsonObject { ["dualSidePosition"] = false }));
        Rest("GET", "/dapi/v1/openOrders", 1, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, CmMarket, false, TradingState.Get(p, "symbol")).Select(o => (JsonNode)UmOrder(o)).ToArray())));
        Rest("GET", "/dapi/v1/openAlgoOrders", 1, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, CmMarket, true, TradingState.Get(p, "symbol")).Select(o => (JsonNode)UmOrder(o)).ToArray())));
        Rest("GET", "/dapi/v1/order", 1, ctx => Signed(ctx, (a, p) => UmOrder(Trading.QueryOrder(a, CmMarket, p))));
        Rest("POST", "/dapi/v1/order", 1, ctx => Signed(ctx, (a, p) => UmOrder(NewCmOrder(a, p))));
        Rest("DELETE", "/dapi/v1/order", 1, ctx => Signed(ctx, (a, p) => UmOrder(Trading.CancelOrder(a, CmMarket, p, Now, false))));
        MapPortfolioMargin();
    }

    private JsonNode CoinFuturesExchangeInfo() => new JsonObject
    {
        ["timezone"] = "UTC",
        ["serverTime"] = Now,
        ["rateLimits"] = new JsonArray(new JsonObject { ["rateLimitType"] = "REQUEST_WEIGHT", ["interval"] = "MINUTE", ["intervalNum"] = 1, ["limit"] = 2400 }),
        ["symbols"] = new JsonArray(CoinFuturesSymbols.Select(s => (JsonNode)new JsonObject
        {
            ["symbol"] = s.Symbol, ["pair"] = s.BaseAsset + s.QuoteAsset, ["contractType"] = "PERPETUAL", ["deliveryDate"] = 4133404800000,
            ["onboardDate"] = 1597042800000, ["contractStatus"] = CoinContractStatus, ["contractSize"] = (int)CoinContractSize,
            ["baseAsset"] = s.BaseAsset, ["quoteAsset"] = s.QuoteAsset, ["marginAsset"] = s.BaseAsset, ["pricePrecision"] = 1, ["quantityPrecision"] = 0,
            ["baseAssetPrecision"] = 8, ["quotePrecision"] = 8, ["underlyingType"] = "COIN",
            ["orderTypes"] = new JsonArray("LIMIT", "MARKET", "STOP", "STOP_MARKET", "TAKE_PROFIT", "TAKE_PROFIT_MARKET", "TRAILING_STOP_MARKET"),
            ["timeInForce"] = new JsonArray("GTC", "IOC", "FOK", "GTX"),
            ["filters"] = new JsonArray(
                new JsonObject { ["filterType"] = "PRICE_FILTER", ["minPrice"] = D(s.Tick), ["maxPrice"] = D(s.Mid * 100), ["tickSize"] = D(s.Tick) },
                new JsonObject { ["filterType"] = "LOT_SIZE", ["minQty"] = D(s.Step), ["maxQty"] = "1000000", ["stepSize"] = D(s.Step) },
                new JsonObject { ["filterType"] = "MARKET_LOT_SIZE", ["minQty"] = D(s.Step), ["maxQty"] = "60000", ["stepSize"] = D(s.Step) }),
        }).ToArray()),
    };

    /// <summary>A new plain order; its initial margin (in coin) must fit in the coin wallet's available balance.</summary>
    private ServerOrder NewCmOrder(Account account, Dictionary<string, string> p, string market = CmMarket)
    {
        var s = CoinFuturesSymbol(TradingState.Get(p, "symbol"));
        var quantity = TradingState.Dec(p, "quantity") ?? 0;
        var price = TradingState.Dec(p, "price") ?? (TradingState.Get(p, "side") == "BUY" ? Market.BestAsk(s) : Market.BestBid(s));
        lock (Trading.Lock)
        {
            if (quantity * CoinContractSize / price / Position(account, s.Symbol).Leverage > CmAvailable(account, s))
                throw new ApiError(400, -2019, "Margin is insufficient.");
        }

        var order = Trading.NewOrder(account, market, p, Now, false);
        if (order.Status == "FILLED")
        {
            lock (Trading.Lock)
            {
                var position = Position(account, s.Symbol);
                var fillPrice = order.QuoteQuantity / order.ExecutedQuantity;
                var signed = order.Side == "BUY" ? order.ExecutedQuantity : -order.ExecutedQuantity;
                if (position.Amount == 0 || Math.Sign(position.Amount) == Math.Sign(signed))
                {
                    // contracts over their coin values: the average entry of an inverse contract
                    var coin = Math.Abs(position.Amount) / (position.EntryPrice == 0 ? 1 : position.EntryPrice) + Math.Abs(signed) / fillPrice;
                    position.Amount += signed;
                    position.EntryPrice = Math.Abs(position.Amount) / coin;
                }
                else
                {
                    var closed = Math.Min(Math.Abs(position.Amount), Math.Abs(signed));
                    CoinWallet(account, s).Free += closed * CoinContractSize * (1 / position.EntryPrice - 1 / fillPrice) * Math.Sign(position.Amount);
                    position.Amount += signed;
                    position.EntryPrice = position.Amount == 0 ? 0 : Math.Sign(position.Amount) == Math.Sign(signed) ? fillPrice : position.EntryPrice;
                }
                position.UpdateTime = order.UpdateTime;
            }
            PushCoinAccountUpdate(account, s, market == CmMarket ? null : PortfolioEventsRoute);
        }
        return order;
    }

    private Balance CoinWallet(Account account, SymbolInfo s)
    {
        var balances = account.Wallet(CmMarket);
        if (!balances.TryGetValue(s.BaseAsset, out var wallet))
            balances[s.BaseAsset] = wallet = new Balance();
        return wallet;
    }

    private decimal CmUnrealizedProfit(Account account, SymbolInfo s)
    {
        var position = Position(account, s.Symbol);
        return position.Amount == 0 ? 0 : position.Amount * CoinContractSize * (1 / position.EntryPrice - 1 / MarkPrice(s));
    }

    private decimal CmInitialMargin(Account account, SymbolInfo s)
        => Math.Abs(Position(account, s.Symbol).Amount) * CoinContractSize / MarkPrice(s) / Position(account, s.Symbol).Leverage
           + Trading.OpenOrders(account, CmMarket, false, s.Symbol).Sum(o => o.Quantity * CoinContractSize / o.Price / Position(account, s.Symbol).Leverage);

    private decimal CmAvailable(Account account, SymbolInfo s)
        => CoinWallet(account, s).Free + CmUnrealizedProfit(account, s) - CmInitialMargin(account, s);

    private JsonNode CmAccount(Account account)
    {
        lock (Trading.Lock)
            return new JsonObject
            {
                ["feeTier"] = 0, ["canTrade"] = true, ["canDeposit"] = true, ["canWithdraw"] = true, ["updateTime"] = Now,
                ["assets"] = new JsonArray(CoinFuturesSymbols.GroupBy(s => s.BaseAsset).Select(g =>
                {
                    var s = g.First();
                    var (wallet, unrealized, initial) = (CoinWallet(account, s).Free, CmUnrealizedProfit(account, s), CmInitialMargin(account, s));
                    return (JsonNode)new JsonObject
                    {
                        ["asset"] = s.BaseAsset, ["walletBalance"] = D(wallet), ["unrealizedProfit"] = D(unrealized), ["marginBalance"] = D(wallet + unrealized),
                        ["maintMargin"] = D(initial / 5), ["initialMargin"] = D(initial), ["positionInitialMargin"] = D(initial), ["openOrderInitialMargin"] = "0",
                        ["maxWithdrawAmount"] = D(CmAvailable(account, s)), ["crossWalletBalance"] = D(wallet), ["crossUnPnl"] = D(unrealized),
                        ["availableBalance"] = D(CmAvailable(account, s)), ["updateTime"] = Now,
                    };
                }).ToArray()),
                ["positions"] = new JsonArray(CoinFuturesSymbols.Select(s => CmPosition(account, s)).ToArray()),
            };
    }

    private JsonNode CmPosition(Account account, SymbolInfo s)
    {
        var position = Position(account, s.Symbol);
        return new JsonObject
        {
            ["symbol"] = s.Symbol, ["positionAmt"] = D(position.Amount), ["entryPrice"] = D(position.EntryPrice), ["markPrice"] = D(MarkPrice(s)),
            ["unRealizedProfit"] = D(CmUnrealizedProfit(account, s)), ["liquidationPrice"] = "0", ["leverage"] = position.Leverage.ToString(), ["maxQty"] = "1000",
            ["marginType"] = "cross", ["isolatedMargin"] = "0", ["isAutoAddMargin"] = "false", ["positionSide"] = "BOTH",
            ["notionalValue"] = D(position.Amount * CoinContractSize / MarkPrice(s)), ["isolatedWallet"] = "0", ["updateTime"] = position.UpdateTime,
        };
    }

    /// <summary>The user-data event of a changed COIN-M account: its coin wallet and the symbol's position.</summary>
    private void PushCoinAccountUpdate(Account account, SymbolInfo s, string route)
    {
        JsonNode update;
        lock (Trading.Lock)
        {
            var position = Position(account, s.Symbol);
            var wallet = CoinWallet(account, s).Free;
            update = new JsonObject
            {
                ["e"] = "ACCOUNT_UPDATE", ["E"] = Now, ["T"] = position.UpdateTime, ["fs"] = route,
                ["a"] = new JsonObject
                {
                    ["m"] = "ORDER",
                    ["B"] = new JsonArray(new JsonObject { ["a"] = s.BaseAsset, ["wb"] = D(wallet), ["cw"] = D(wallet), ["bc"] = "0" }),
                    ["P"] = new JsonArray(new JsonObject
                    {
                        ["s"] = s.Symbol, ["pa"] = D(position.Amount), ["ep"] = D(position.EntryPrice), ["cr"] = "0", ["up"] = D(CmUnrealizedProfit(account, s)),
                        ["mt"] = "cross", ["iw"] = "0", ["ps"] = "BOTH",
                    }),
                },
            };
        }
        Push(listenKeys.Where(k => k.Value == account).Select(k => k.Key), update);
    }
}

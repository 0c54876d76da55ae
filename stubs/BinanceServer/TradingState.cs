// Stand-in for the exchange's accounts and order handling (replacement server for tests): per API
// key balances and orders; MARKET orders and crossing LIMIT orders fill at the best price, other
// LIMIT orders rest and lock their funds; conditional (strategy) orders are kept apart;
// transfers between the spot wallet and the futures wallets an account may keep apart. An order's side is taken under
// the names SideNames lists (the exchange's; a test adds a client's marker for one).
namespace BinanceServer;

public sealed class ServerOrder
{
    public long OrderId { get; init; }
    public string Symbol { get; init; }
    public string ClientOrderId { get; init; }
    public string Side { get; init; }
    public string Type { get; init; }
    public string TimeInForce { get; init; }
    public decimal Price { get; init; }
    public decimal StopPrice { get; init; }
    public decimal Quantity { get; init; }
    public decimal ExecutedQuantity { get; set; }
    public decimal QuoteQuantity { get; set; }
    public string Status { get; set; }
    public long Time { get; init; }
    public long UpdateTime { get; set; }
    /// <summary>True for a conditional (strategy) order of the portfolio-margin routes.</summary>
    public bool IsConditional { get; init; }
    /// <summary>The order only reduces the position (reduceOnly=true).</summary>
    public bool ReduceOnly { get; init; }
    /// <summary>Which order book of the account holds it: "spot", "margin" (settled as spot), "cm", "um", "dapi".</summary>
    public string Market { get; init; }
}

public sealed class Balance
{
    public decimal Free { get; set; }
    public decimal Locked { get; set; }
    /// <summary>What the margin account owes of the asset (lent to it, counted in Free).</summary>
    public decimal Borrowed { get; set; }
}

public sealed class Account
{
    public string ApiKey { get; init; }
    public string SecretKey { get; init; }
    public Dictionary<string, Balance> Balances { get; } = new(StringComparer.Ordinal);
    public List<ServerOrder> Orders { get; } = [];

    /// <summary>The futures wallets ("um", "dapi") an account keeps apart from Balances, its spot wallet; a market without
    /// one of its own trades on Balances.</summary>
    public Dictionary<string, Dictionary<string, Balance>> FuturesWallets { get; } = new(StringComparer.Ordinal);

    public Dictionary<string, Balance> Wallet(string market) => FuturesWallets.TryGetValue(market, out var wallet) ? wallet : Balances;
}

public sealed class ApiError(int httpStatus, int code, string message) : Exception(message)
{
    public int HttpStatus { get; } = httpStatus;
    public int Code { get; } = code;
}

public sealed class TradingState
{
    private readonly MarketState market;
    private readonly Dictionary<string, Account> accounts = new(StringComparer.Ordinal);
    private readonly object locker = new();
    private long nextOrderId = 1000;

    public TradingState(MarketState market) => this.market = market;

    /// <summary>The margin orders' side effects (sideEffectType) that borrow what the order lacks.</summary>
    public HashSet<string> BorrowingSideEffects { get; } = new(StringComparer.Ordinal) { "MARGIN_BUY", "AUTO_BORROW_REPAY" };

    /// <summary>The names an order's side is taken under (the exchange's own; a test adds a client's marker for one).</summary>
    public Dictionary<string, string> SideNames { get; } = new(StringComparer.Ordinal) { ["BUY"] = "BUY", ["SELL"] = "SELL" };

    public Account AddAccount(string apiKey, string secretKey, IDictionary<string, decimal> balances)
    {
        var account = new Account { ApiKey = apiKey, SecretKey = secretKey };
        foreach (var (asset, amount) in balances)
            account.Balances[asset] = new Balance { Free = amount };
        lock (locker)
            accounts[apiKey] = account;
        return account;
    }

    public bool TryGetAccount(string apiKey, out Account account)
    {
        lock (locker)
            return accounts.TryGetValue(apiKey ?? "", out account);
    }

    public object Lock => locker;

    public SymbolInfo GetSymbol(string symbol)
        => symbol != null && market.Symbols.TryGetValue(symbol, out var s) ? s : throw new ApiError(400, -1121, "Invalid symbol.");

    public ServerOrder NewOrder(Account account, string marketName, IDictionary<string, string> p, long now, bool conditional)
    {
        var s = GetSymbol(Get(p, "symbol"));
        if (!SideNames.TryGetValue(Get(p, "side") ?? "", out var side))
            throw new ApiError(400, -1117, "Invalid side.");
        var type = conditional ? Get(p, "strategyType") : Get(p, "type");
        if (type == null)
            throw new ApiError(400, -1102, $"Mandatory parameter '{(conditional ? "strategyType" : "type")}' was not sent, was empty/null, or malformed.");
        var plain = type is "LIMIT" or "MARKET";
        if (conditional == plain || (marketName is "spot" or "margin" && !plain))
            throw new ApiError(400, -1116, "Invalid orderType.");
        var quantity = Dec(p, "quantity") ?? throw new ApiError(400, -1102, "Mandatory parameter 'quantity' was not sent, was empty/null, or malformed.");
        var price = Dec(p, "price");
        if (type == "LIMIT" && price == null)
            throw new ApiError(400, -1102, "Mandatory parameter 'price' was not sent, was empty/null, or malformed.");
        var stopPrice = Dec(p, "stopPrice");
        if (conditional && type != "TRAILING_STOP_MARKET" && stopPrice == null)
            throw new ApiError(400, -1102, "Mandatory parameter 'stopPrice' was not sent, was empty/null, or malformed.");

        lock (locker)
        {
            var order = new ServerOrder
            {
                OrderId = ++nextOrderId,
                Symbol = s.Symbol,
                ClientOrderId = Get(p, conditional ? "newClientStrategyId" : "newClientOrderId") ?? $"srv{nextOrderId}",
                Side = side,
                Type = type,
                TimeInForce = Get(p, "timeInForce") ?? (type == "MARKET" ? null : "GTC"),
                Price = price ?? 0,
                StopPrice = stopPrice ?? 0,
                Quantity = quantity,
                Status = "NEW",
                Time = now,
                UpdateTime = now,
                IsConditional = conditional,
                ReduceOnly = string.Equals(Get(p, "reduceOnly"), "true", StringComparison.OrdinalIgnoreCase),
                Market = marketName,
            };

            if (!conditional)
            {
                var best = side == "BUY" ? market.BestAsk(s) : market.BestBid(s);
                var crosses = type == "MARKET" || (side == "BUY" ? price >= best : price <= best);
                if (marketName == "margin" && BorrowingSideEffects.Contains(Get(p, "sideEffectType") ?? ""))
                {
                    var (asset, need) = side == "BUY" ? (s.QuoteAsset, quantity * (crosses ? best : order.Price)) : (s.BaseAsset, quantity);
                    Borrow(account, asset, need - GetBalance(account, asset).Free);
                }
                if (marketName is "spot" or "margin")
                    Settle(account, s, order, crosses, best);
                else if (crosses)
                    Fill(order, best);
            }

            account.Orders.Add(order);
            return order;
        }
    }

    public ServerOrder CancelOrder(Account account, string marketName, IDictionary<string, string> p, long now, bool conditional)
    {
        var s = GetSymbol(Get(p, "symbol"));
        var id = Get(p, conditional ? "strategyId" : "orderId");
        var clientId = Get(p, "origClientOrderId");
        lock (locker)
        {
            var order = account.Orders.FirstOrDefault(o => o.Market == marketName && o.IsConditional == conditional && o.Symbol == s.Symbol
                                                           && (id != null ? o.OrderId.ToString() == id : o.ClientOrderId == clientId));
            if (order == null || order.Status != "NEW")
                throw new ApiError(400, -2011, "Unknown order sent.");

            order.Status = "CANCELED";
            order.UpdateTime = now;
            if (marketName is "spot" or "margin")
                Unlock(account, s, order);
            return order;
        }
    }

    /// <summary>An order of the account by its id (orderId) or client id (origClientOrderId), in any status.</summary>
    public ServerOrder QueryOrder(Account account, string marketName, IDictionary<string, string> p)
    {
        var s = GetSymbol(Get(p, "symbol"));
        var id = Get(p, "orderId");
        var clientId = Get(p, "origClientOrderId");
        lock (locker)
            return account.Orders.FirstOrDefault(o => o.Market == marketName && !o.IsConditional && o.Symbol == s.Symbol
                                                      && (id != null ? o.OrderId.ToString() == id : o.ClientOrderId == clientId))
                   ?? throw new ApiError(400, -2013, "Order does not exist.");
    }

    /// <summary>
    /// The account's orders of a symbol from startTime on, oldest first, at most limit (500 when not sent): all of them,
    /// or with fills only the filled ones (a fill is one trade, at its update time).
    /// </summary>
    public ServerOrder[] History(Account account, string marketName, IDictionary<string, string> p, bool fills)
    {
        var s = GetSymbol(Get(p, "symbol"));
        var from = (long)(Dec(p, "startTime") ?? 0);
        lock (locker)
            return account.Orders.Where(o => o.Market == marketName && !o.IsConditional && o.Symbol == s.Symbol && (!fills || o.ExecutedQuantity > 0))
                .Select(o => (Order: o, Time: fills ? o.UpdateTime : o.Time)).Where(x => x.Time >= from).OrderBy(x => x.Time)
                .Take((int)(Dec(p, "limit") ?? 500)).Select(x => x.Order).ToArray();
    }

    /// <summary>Lends the margin account an amount of the asset (nothing where it is not positive).</summary>
    public void Borrow(Account account, string asset, decimal amount)
    {
        lock (locker)
        {
            if (amount <= 0)
                return;
            var balance = GetBalance(account, asset);
            balance.Free += amount;
            balance.Borrowed += amount;
        }
    }

    /// <summary>Pays back an amount of the asset's loan from its free balance.</summary>
    public void Repay(Account account, string asset, decimal amount)
    {
        lock (locker)
        {
            var balance = GetBalance(account, asset);
            if (amount <= 0 || amount > balance.Borrowed)
                throw new ApiError(400, -3015, "Repayment amount exceeds the borrowed amount.");
            if (amount > balance.Free)
                throw new ApiError(400, -3041, "Balance is not enough.");
            balance.Free -= amount;
            balance.Borrowed -= amount;
        }
    }

    public int OrderCount(Account account)
    {
        lock (locker)
            return account.Orders.Count;
    }

    public ServerOrder[] OpenOrders(Account account, string marketName, bool conditional, string symbol)
    {
        lock (locker)
            return account.Orders.Where(o => o.Market == marketName && o.IsConditional == conditional && o.Status == "NEW" && (symbol == null || o.Symbol == symbol)).ToArray();
    }

    private static void Fill(ServerOrder order, decimal price)
    {
        order.ExecutedQuantity = order.Quantity;
        order.QuoteQuantity = order.Quantity * price;
        order.Status = "FILLED";
    }

    /// <summary>Spot: a fill moves base and quote at once; a resting order locks what it may spend.</summary>
    private static void Settle(Account account, SymbolInfo s, ServerOrder order, bool fills, decimal best)
    {
        var baseBalance = GetBalance(account, s.BaseAsset);
        var quoteBalance = GetBalance(account, s.QuoteAsset);
        var cost = order.Quantity * (fills ? best : order.Price);
        if (order.Side == "BUY" ? quoteBalance.Free < cost : baseBalance.Free < order.Quantity)
            throw new ApiError(400, -2010, "Account has insufficient balance for requested action.");

        if (fills)
        {
            Fill(order, best);
            if (order.Side == "BUY") { quoteBalance.Free -= cost; baseBalance.Free += order.Quantity; }
            else { baseBalance.Free -= order.Quantity; quoteBalance.Free += cost; }
        }
        else if (order.Side == "BUY") { quoteBalance.Free -= cost; quoteBalance.Locked += cost; }
        else { baseBalance.Free -= order.Quantity; baseBalance.Locked += order.Quantity; }
    }

    private static void Unlock(Account account, SymbolInfo s, ServerOrder order)
    {
        if (order.Side == "BUY")
        {
            var quote = GetBalance(account, s.QuoteAsset);
            var cost = order.Quantity * order.Price;
            quote.Locked -= cost; quote.Free += cost;
        }
        else
        {
            var b = GetBalance(account, s.BaseAsset);
            b.Locked -= order.Quantity; b.Free += order.Quantity;
        }
    }

    /// <summary>
    /// A transfer between the spot wallet and a futures wallet (/sapi/v1/futures/transfer; type 1 spot to USDT-M, 2 back,
    /// 3 spot to COIN-M, 4 back): the wallet it leaves must hold the amount free. Gives the transfer's id.
    /// </summary>
    public long Transfer(Account account, IDictionary<string, string> p)
    {
        var asset = Get(p, "asset") ?? throw new ApiError(400, -1102, "Mandatory parameter 'asset' was not sent, was empty/null, or malformed.");
        var amount = Dec(p, "amount") is { } a && a > 0 ? a : throw new ApiError(400, -1102, "Mandatory parameter 'amount' was not sent, was empty/null, or malformed.");
        var (from, to) = Get(p, "type") switch
        {
            "1" => ("spot", "um"), "2" => ("um", "spot"), "3" => ("spot", "dapi"), "4" => ("dapi", "spot"),
            _ => throw new ApiError(400, -1100, "Illegal characters found in parameter 'type'."),
        };
        lock (locker)
        {
            if (!account.Wallet(from).TryGetValue(asset, out var source) || source.Free < amount)
                throw new ApiError(400, -5013, "Asset transfer failed: insufficient balance");
            source.Free -= amount;
            var wallet = account.Wallet(to);
            if (!wallet.TryGetValue(asset, out var target))
                wallet[asset] = target = new Balance();
            target.Free += amount;
            return ++nextOrderId;
        }
    }

    private static Balance GetBalance(Account account, string asset)
    {
        if (!account.Balances.TryGetValue(asset, out var balance))
            account.Balances[asset] = balance = new Balance();
        return balance;
    }

    public static string Get(IDictionary<string, string> p, string key) => p.TryGetValue(key, out var v) && !string.IsNullOrEmpty(v) ? v : null;

    public static decimal? Dec(IDictionary<string, string> p, string key)
        => Get(p, key) is { } v ? decimal.TryParse(v, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var d) ? d : throw new ApiError(400, -1100, $"Illegal characters found in parameter '{key}'.") : null;
}

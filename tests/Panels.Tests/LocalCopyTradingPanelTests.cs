using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using LocalCopyTradingPanel.BusinessLayer.Synchronization;
using LocalCopyTradingPanel.Misc;
using LocalCopyTradingPanel.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

/// <summary>A broker with a master and a follower account: market orders fill at once into one net position per
/// account and symbol; closing reduces it; limit orders stay working until cancelled.</summary>
public class CopyTradingTestVendor : Vendor
{
    public const string VENDOR_NAME = "Copy trading test vendor";
    public readonly List<PlaceOrderRequestParameters> Placed = new();
    private readonly Dictionary<(string Account, string Symbol), (Side Side, double Quantity)> positions = new();
    private int lastId;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = "MASTER", AccountName = "MASTER", Balance = 100000 }, new() { AccountId = "FOLLOWER", AccountName = "FOLLOWER", Balance = 100000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day), new LimitOrderType(TimeInForce.Day) };

    public void AddSymbol(string id)
    {
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.0001, LotSize = 100000, LotStep = 0.01, MinLot = 0.01, MaxLot = 100, HistoryType = HistoryType.BidAsk });
        this.PushMessage(new Quote(id, 1.1, 1, 1.1002, 1, DateTime.UtcNow));
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        lock (this.Placed)
            this.Placed.Add(parameters);
        string id = "O" + Interlocked.Increment(ref this.lastId);
        if (parameters.OrderTypeId == OrderType.Market)
            this.Fill(parameters.AccountId, parameters.SymbolId, parameters.Side, parameters.Quantity);
        else
            this.PushOrder(id, parameters.SymbolId, parameters.AccountId, parameters.Side, parameters.Price, parameters.Quantity, OrderStatus.Opened);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, id);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        var order = parameters.Order;
        this.PushOrder(order.Id, order.Symbol.Id, order.Account.Id, order.Side, order.Price, order.TotalQuantity, OrderStatus.Cancelled);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, order.Id);
    }

    /// <summary>The order's state, and the same state into the order history.</summary>
    private void PushOrder(string id, string symbol, string account, Side side, double price, double quantity, OrderStatus status)
    {
        var order = new MessageOpenOrder(symbol)
        {
            OrderId = id, AccountId = account, OrderTypeId = OrderType.Limit, Side = side, Price = price, TotalQuantity = quantity,
            TimeInForce = TimeInForce.Day, Status = status, LastUpdateTime = DateTime.UtcNow
        };
        this.PushMessage(order);
        this.PushMessage(new MessageOrderHistory(order));
    }

    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        var position = parameters.Position;
        this.Fill(position.Account.Id, position.Symbol.Id, position.Side == Side.Buy ? Side.Sell : Side.Buy, parameters.CloseQuantity);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, null);
    }

    private void Fill(string account, string symbol, Side side, double quantity)
    {
        string id = $"{account}-{symbol}";
        (Side Side, double Quantity) next;
        lock (this.positions)
        {
            var current = this.positions.GetValueOrDefault((account, symbol));
            double signed = (current.Side == Side.Sell ? -current.Quantity : current.Quantity) + (side == Side.Sell ? -quantity : quantity);
            next = (signed < 0 ? Side.Sell : Side.Buy, Math.Round(Math.Abs(signed), 8));
            this.positions[(account, symbol)] = next;
        }
        if (next.Quantity == 0)
            this.PushMessage(new MessageClosePosition { PositionId = id });
        else
            this.PushMessage(new MessageOpenPosition(symbol) { PositionId = id, AccountId = account, Side = next.Side, Quantity = next.Quantity, OpenPrice = 1.1, OpenTime = DateTime.UtcNow });
    }
}

public class LocalCopyTradingPanelTests
{
    private record Market(Connection Connection, CopyTradingTestVendor Vendor, Account Master, Account Follower);

    /// <summary>A connection of its own per test (a bot's position copying closes the follower's other positions).</summary>
    private static Market NewMarket()
    {
        _ = TestMarket.Connection; // the core initialised once
        Headless.InstallApplication();
        var info = new ConnectionInfo { Name = "Copy trading " + Guid.NewGuid().ToString("N")[..6], VendorName = CopyTradingTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var connection = Core.Instance.Connections.CreateConnection(info);
        connection.Connect();
        Assert.True(connection.Connected);
        var accounts = connection.BusinessObjects.Accounts;
        return new Market(connection, (CopyTradingTestVendor)connection.Vendor, accounts.Single(a => a.Id == "MASTER"), accounts.Single(a => a.Id == "FOLLOWER"));
    }

    private static Symbol AddSymbol(Market market, string name)
    {
        string id = name + Guid.NewGuid().ToString("N")[..6];
        market.Vendor.AddSymbol(id);
        return market.Connection.BusinessObjects.GetSymbol(id);
    }

    /// <summary>A bot as the bot screen makes one: the master account and one follower with a quantity multiplier,
    /// added to the panel's manager (which starts its default algorithm, position copying).</summary>
    private static LocalCopyTradingBot NewBot(Market market, double multiplier, CopyTradingAlgorithmType algorithm = CopyTradingAlgorithmType.PositionCopying)
    {
        var bot = new LocalCopyTradingBot { Name = "Bot " + Guid.NewGuid().ToString("N")[..6], ConnectionId = market.Connection.Id, Account = market.Master };
        bot.Settings = new List<SettingItem> { new SettingItemInteger("algorithmType", (int)algorithm) }; // the bot screen's algorithm selector
        var follower = new LocalCopyTradingDependency(bot)
        {
            ConnectionId = market.Connection.Id, Account = market.Follower, QuantityMode = LocalCopyTradingQuantityMode.Multiplier, QuantityMultiplier = multiplier, IsActive = true
        };
        bot.Dependencies = [follower];
        LocalCopyTradingManager.Instance.Add(bot);
        return bot;
    }

    private static void Buy(Market market, Symbol symbol, double quantity)
        => Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol, Account = market.Master, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = quantity
        }).Status);

    private static Position FollowerPosition(Market market, Symbol symbol, double quantity)
    {
        for (int i = 0; i < 1200; i++)
        {
            if (Core.Instance.Positions.FirstOrDefault(p => Equals(p.Account, market.Follower) && p.Symbol == symbol && p.Quantity >= quantity) is { } found)
                return found;
            Thread.Sleep(50);
        }
        return Core.Instance.Positions.FirstOrDefault(p => Equals(p.Account, market.Follower) && p.Symbol == symbol);
    }

    [Fact]
    public void A_started_bot_copies_the_master_position_to_the_follower_scaled_by_its_multiplier()
    {
        var market = NewMarket();
        var symbol = AddSymbol(market, "EURUSD");
        var bot = NewBot(market, 2);
        try
        {
            bot.IsActive = true; // asks to synchronize all positions: the host's message box answers Yes
            Buy(market, symbol, 0.5);

            var position = FollowerPosition(market, symbol, 1);
            Assert.NotNull(position);
            Assert.Equal(Side.Buy, position.Side);
            Assert.Equal(1, position.Quantity, 6);
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }

    [Fact]
    public void A_mapped_symbol_is_copied_as_the_follower_symbol_it_is_mapped_to()
    {
        var market = NewMarket();
        var parent = AddSymbol(market, "XAUUSD");
        var child = AddSymbol(market, "GOLD");
        var bot = NewBot(market, 1);
        try
        {
            // as the symbols mapping screen saves a map: the parent symbol keyed by its complex id
            ((CopyTradingSymbolsMapper)bot.SymbolsMapper).SetSymbolsMap(new Dictionary<SymbolComplexIdentifier, LocalCopySymbolMap>
            {
                [parent.ComplexId] = new() { Enabled = true, ParentSymbol = parent, ChildSymbol = child }
            });
            bot.IsActive = true;
            Buy(market, parent, 0.3);

            var position = FollowerPosition(market, child, 0.3);
            Assert.NotNull(position);
            Assert.Equal(0.3, position.Quantity, 6);
            Assert.DoesNotContain(Core.Instance.Positions, p => Equals(p.Account, market.Follower) && p.Symbol == parent);
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }

    [Fact]
    public void A_stopped_bot_copies_nothing()
    {
        var market = NewMarket();
        var symbol = AddSymbol(market, "EURUSD");
        var bot = NewBot(market, 2);
        try
        {
            Buy(market, symbol, 0.5);
            Thread.Sleep(1000);

            Assert.Single(market.Vendor.Placed);
            Assert.DoesNotContain(Core.Instance.Positions, p => Equals(p.Account, market.Follower));
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }

    [Fact]
    public void The_copy_trading_panel_lists_the_bots_and_shows_a_bots_log()
    {
        var market = NewMarket();
        var bot = NewBot(market, 1);
        try
        {
            var panel = TablePanelHost.Open<LocalCopyTradingPanel.LocalCopyTradingPanel>("LocalCopyTradingPanel");
            Assert.Contains(panel.Table.RowsArray, r => r.item.DataObject == bot);
            bot.IsActive = true; // the bot logs its start
            Assert.Contains(bot.LoadLogsHistory(DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow.AddMinutes(1)), e => e.Event == "Bot has been started");
            panel.Dispose();
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }

    /// <summary>Mended: the symbols mapping screen took a switched-off map with no leading symbol for valid, so its save
    /// (enabled while there is no warning) threw with nothing stored.</summary>
    [Fact]
    public void The_symbols_mapping_screen_warns_of_a_map_without_a_leading_symbol()
    {
        var market = NewMarket(); // its connection has no symbol: a new map gets no leading symbol
        var bot = NewBot(market, 1);
        try
        {
            var botModel = new LocalCopyTradingPanel.ViewModels.LocalCopyTradingBotViewModel(_ => { });
            botModel.Populate(bot);
            var mapping = new LocalCopyTradingPanel.ViewModels.LocalCopySymbolsMappingViewModel(_ => { });
            mapping.Populate(botModel);
            CustomSessionsManagerTests.Get<System.Windows.Input.ICommand>(mapping, "AddSymbolCommand").Execute(null);
            var map = Assert.Single(CustomSessionsManagerTests.Get<IList<SymbolMapModel>>(mapping, "Maps"));
            var followerMaps = CustomSessionsManagerTests.Get<IList<DependencySymbolsMapsModel>>(mapping, "DependencyMaps");
            Assert.True(SpinWait.SpinUntil(() => !map.IsLoading && followerMaps.All(d => d.Maps.All(m => !m.IsLoading)), 10000));
            map.Enabled = false;

            Assert.Contains("blank symbol", CustomSessionsManagerTests.Get<string>(mapping, "WarningText"));
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }

    [Fact]
    public void A_cancel_all_of_one_symbol_on_an_account_is_not_taken_for_the_accounts_orders_of_other_symbols()
    {
        // the core's symbol-and-account cancel-all derived from the account-wide one: the copier's request history
        // (and vendors testing the account-wide kind first) took it for a cancel of every order of the account
        var market = NewMarket();
        var eur = AddSymbol(market, "EURUSD");
        var gbp = AddSymbol(market, "GBPUSD");
        Order PlaceLimit(Symbol symbol)
        {
            var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = market.Master, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 1.05, Quantity = 0.1 });
            return Core.Instance.GetOrderById(result.OrderId, market.Connection.Id);
        }
        var eurOrder = PlaceLimit(eur);
        var gbpOrder = PlaceLimit(gbp);
        var history = new RequestParametersHistory();
        var cancelEur = new CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest { AccountComplexIdentifier = market.Master.ComplexId, SymbolComplexIdentifier = eur.ComplexId };
        history.Add(cancelEur);

        Core.Instance.CancelOrder(eurOrder);
        Core.Instance.CancelOrder(gbpOrder);

        Assert.True(history.TryGetRequestParameters(eurOrder, out var found));
        Assert.Same(cancelEur, found);
        Assert.False(history.TryGetRequestParameters(gbpOrder, out _));
    }

    [Fact]
    public void Bracket_shares_trimmed_down_to_the_minimum_lot_are_still_copied()
    {
        var market = NewMarket();
        var symbol = AddSymbol(market, "EURUSD"); // lot step and minimum lot 0.01

        // two equal parent brackets over a follower position of 0.03: both shares round up to 0.02
        var quantities = CopyTradingSynchronizer.CalculateQuantities([1, 1], 2, 0.03, symbol);

        Assert.Equal(new[] { 0.01, 0.02 }, quantities.Order());
    }

    [Fact]
    public void A_flush_of_the_request_history_keeps_the_requests_of_the_last_minute()
    {
        var market = NewMarket();
        var symbol = AddSymbol(market, "EURUSD");
        var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = market.Master, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 1.05, Quantity = 0.1 });
        var order = Core.Instance.GetOrderById(result.OrderId, market.Connection.Id);
        var history = new RequestParametersHistory();
        var modify = new ModifyOrderRequestParameters(order);
        history.Add(modify);

        history.Flush();

        Assert.True(history.TryGetRequestParameters(order, out var found));
        Assert.Same(modify, found);
    }

    [Theory]
    [InlineData(CopyTradingAlgorithmType.RequestCopying)]
    [InlineData(CopyTradingAlgorithmType.PortfolioCopying)]
    public void A_request_or_portfolio_copying_bot_copies_the_masters_limit_order_to_the_follower_scaled(CopyTradingAlgorithmType algorithm)
    {
        var market = NewMarket();
        var symbol = AddSymbol(market, "EURUSD");
        var bot = NewBot(market, 2, algorithm);
        try
        {
            bot.IsActive = true;
            Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = market.Master, Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 1.15, Quantity = 0.1 });

            PlaceOrderRequestParameters copy = null;
            for (int i = 0; i < 1200 && copy == null; i++, Thread.Sleep(50))
                lock (market.Vendor.Placed)
                    copy = market.Vendor.Placed.FirstOrDefault(p => p.AccountId == "FOLLOWER");
            Assert.NotNull(copy);
            Assert.Equal((Side.Sell, OrderType.Limit, 1.15, 0.2), (copy.Side, copy.OrderTypeId, copy.Price, Math.Round(copy.Quantity, 6)));
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }

    [Fact]
    public void A_masters_cancel_all_is_repeated_on_each_follower_of_a_portfolio_copying_bot()
    {
        var market = NewMarket();
        var other = NewMarket();
        var symbol = AddSymbol(market, "EURUSD");
        other.Vendor.AddSymbol(symbol.Id);
        var bot = NewBot(market, 1, CopyTradingAlgorithmType.PortfolioCopying);
        bot.Dependencies = [.. bot.Dependencies, new LocalCopyTradingDependency(bot)
            { ConnectionId = other.Connection.Id, Account = other.Follower, QuantityMode = LocalCopyTradingQuantityMode.Multiplier, QuantityMultiplier = 1, IsActive = true }];
        // the followers taken one after another, as where they outnumber the cores
        CustomSessionsManagerTests.Get<ParallelOptions>(CustomSessionsManagerTests.Get<object>(bot, "algorithm"), "ParallelOptions").MaxDegreeOfParallelism = 1;
        try
        {
            bot.IsActive = true;
            var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = market.Master, Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 1.15, Quantity = 0.1 });
            var order = Core.Instance.GetOrderById(result.OrderId, market.Connection.Id);
            Order[] FollowerOrders() => Core.Instance.Orders.Where(o => Equals(o.Account, market.Follower) || Equals(o.Account, other.Follower)).ToArray();
            Assert.True(SpinWait.SpinUntil(() => FollowerOrders().Length == 2, 60000));

            // the master connection announces a cancel-all of the master account, and the vendor cancels its order
            typeof(Core).GetMethod("OnNewRequest", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!
                .Invoke(Core.Instance, [market.Connection, new CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest { AccountComplexIdentifier = market.Master.ComplexId }]);
            market.Vendor.CancelOrder(new CancelOrderRequestParameters { Order = order });

            // mended: the first follower to repeat the cancel-all marked it handled for all, so the other kept its order
            Assert.True(SpinWait.SpinUntil(() => FollowerOrders().Length == 0, 10000), string.Join(", ", FollowerOrders().Select(o => o.Account.Connection.Name)));
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }

    [Fact]
    public void When_the_master_reverses_the_follower_reverses_and_stays_linked()
    {
        var market = NewMarket();
        var symbol = AddSymbol(market, "EURUSD");
        var bot = NewBot(market, 2);
        try
        {
            bot.IsActive = true;
            Buy(market, symbol, 0.5);
            Assert.Equal(Side.Buy, FollowerPosition(market, symbol, 1).Side);
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = market.Master, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 1
            }).Status);

            Position position = null;
            for (int i = 0; i < 1200 && position?.Side != Side.Sell; i++, Thread.Sleep(50))
                position = FollowerPosition(market, symbol, 1);
            Assert.Equal((Side.Sell, 1.0), (position.Side, Math.Round(position.Quantity, 6)));
            Thread.Sleep(300); // the synchronization's last log entries
            Assert.DoesNotContain(bot.LoadLogsHistory(DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow.AddMinutes(1)), e => e.Type == LoggingLevel.Error);
        }
        finally
        {
            LocalCopyTradingManager.Instance.Remove(bot);
        }
    }
}

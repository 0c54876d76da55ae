using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.Tests;

/// <summary>The emulated broker's jobs, each through a core connection to the replay vendor built on 008.</summary>
public sealed class EmulatorTests
{
    private static readonly (double, double)[] None = Array.Empty<(double, double)>();

    [Fact]
    public void Connect_ServesTheSnapshotsAccountAndSymbol_DisconnectDeletesTheTempFolder()
    {
        string tempFolder;
        using (var emulator = new Emulator())
        {
            Assert.Equal(10000, emulator.Account.Balance);
            Assert.Equal("USD", emulator.Account.AccountCurrency?.Id);
            Assert.Equal(10, emulator.Symbol.LotSize);

            tempFolder = emulator.Vendor.TempFolder;
            Assert.StartsWith(Path.Combine(TradingPlatform.BusinessLayer.Utils.Const.TEMP_PATH, ReplayTestVendor.VENDOR_NAME), tempFolder);
            Assert.True(Directory.Exists(tempFolder));
        }

        Assert.False(Directory.Exists(tempFolder));
    }

    [Fact]
    public void MarketOrder_WalksTheAsks_OpensThePositionAtTheAveragePrice_ChargesTheFee_AndKeepsTheTrades()
    {
        using var emulator = new Emulator(new FeeCalculationSettings { Measurement = FeeMeasurement.LotSize, AccrualType = FeeAccrualType.Volume, FeeValue = 1.5 });

        var placed = emulator.Place(Side.Buy, Emulator.Market, 3);
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        emulator.Book(asks: new[] { (100d, 2d), (101d, 5d) }, bids: new[] { (99d, 4d) });

        // both fills booked: the position of 2 from the first can be seen before the second's
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions is [{ Quantity: 3 }] && emulator.Account.Balance < 10000 - 3, "the position and the fees");
        var position = emulator.Connection.BusinessObjects.Positions.Single();
        Assert.Equal((Side.Buy, 3d), (position.Side, position.Quantity));
        Assert.Equal(100.333333, Math.Round(position.OpenPrice, 6));
        Assert.Equal(10000 - 3 * 1.5, emulator.Account.Balance, 6);

        var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = Emulator.Start, To = Emulator.Start.AddHours(1) }, emulator.Connection.Id);
        Assert.Equal(new[] { (100d, 2d, -3d), (101d, 1d, -1.5d) }, trades.OrderBy(t => t.Price).Select(t => (t.Price, t.Quantity, t.Fee.Value)).ToArray());
        Assert.All(trades, t => Assert.Equal(placed.OrderId, t.OrderId));
    }

    [Fact]
    public void LimitOrder_RestsUntilTheAsksReachItsPrice_AndFillsOnlyAtOrBelowIt()
    {
        using var emulator = new Emulator();

        var placed = emulator.Place(Side.Buy, Emulator.Limit, 2, price: 99);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (98d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Orders.Length == 1, "the resting order");
        Assert.Empty(emulator.Connection.BusinessObjects.Positions);

        emulator.Book(asks: new[] { (99d, 1d), (99.5d, 5d) }, bids: new[] { (98d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions.Length == 1, "the partial fill");
        Assert.Equal(1, emulator.Connection.BusinessObjects.Positions.Single().Quantity);
        Assert.Equal(placed.OrderId, emulator.Connection.BusinessObjects.Orders.Single().Id);

        emulator.Book(asks: new[] { (98.5d, 5d) }, bids: new[] { (98d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Orders.Length == 0 && emulator.Connection.BusinessObjects.Positions.Single().Quantity == 2, "the full fill");
        Assert.Equal(98.75, emulator.Connection.BusinessObjects.Positions.Single().OpenPrice, 6);
    }

    [Fact]
    public void SellStop_WaitsForTheBidToReachTheTrigger_ThenFillsAtTheBid()
    {
        using var emulator = new Emulator();

        emulator.Place(Side.Sell, Emulator.Stop, 1, triggerPrice: 95);
        emulator.Book(asks: new[] { (97d, 5d) }, bids: new[] { (96d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Orders.Length == 1, "the stop order");
        Assert.Empty(emulator.Connection.BusinessObjects.Positions);

        emulator.Book(asks: new[] { (95.5d, 5d) }, bids: new[] { (94.75d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions.Length == 1, "the triggered stop");
        var position = emulator.Connection.BusinessObjects.Positions.Single();
        Assert.Equal((Side.Sell, 1d, 94.75), (position.Side, position.Quantity, position.OpenPrice));
        Assert.Empty(emulator.Connection.BusinessObjects.Orders);
    }

    [Fact]
    public void OffersItsOwnOrderTypes_ATrailingStopPlacedByItsIdFollowsTheBid()
    {
        // Job: the connection's order types are the emulator's own (GetAllowedOrderTypes), with the ids its engine takes.
        using var emulator = new Emulator();
        var types = emulator.Symbol.GetAlowedOrderTypes();
        Assert.Equal(new[] { Emulator.Market, Emulator.Limit, Emulator.Stop, DataChangeUtilities.납() }, types.Select(t => t.Id));
        Assert.Equal(OrderType.TrailingStop, types[3].Name);

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = emulator.Symbol, Account = emulator.Account, Side = Side.Sell, OrderTypeId = types[3].Id, Quantity = 1, TrailOffset = 2, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        emulator.Book(asks: new[] { (100.5d, 5d) }, bids: new[] { (100d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Orders.SingleOrDefault()?.TriggerPrice == 99.5, "the trailing trigger");
        emulator.Book(asks: new[] { (99.5d, 5d) }, bids: new[] { (99.25d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions.Length == 1, "the triggered trailing stop");
        Assert.Equal((Side.Sell, 99.25), (emulator.Connection.BusinessObjects.Positions[0].Side, emulator.Connection.BusinessObjects.Positions[0].OpenPrice));
    }

    [Fact]
    public void OpenPosition_IsValuedAtTheBid_AndClosingItRealizesTheProfitIntoTheBalance()
    {
        using var emulator = new Emulator();

        emulator.Place(Side.Buy, Emulator.Market, 2);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (99d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions.Length == 1, "the position");
        emulator.Book(asks: new[] { (105d, 5d) }, bids: new[] { (104d, 5d) });

        var position = emulator.Connection.BusinessObjects.Positions.Single();
        var pnl = Core.Instance.CalculatePnL(new PnLRequestParameters { Symbol = emulator.Symbol, Account = emulator.Account, PositionId = position.Id });
        Assert.Equal(2 * 10 * (104 - 100), pnl.GrossPnL.Value, 6);

        var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position });
        Assert.Equal(TradingOperationResultStatus.Success, closed.Status);
        emulator.Book(asks: new[] { (105d, 5d) }, bids: new[] { (104d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions.Length == 0 && emulator.Account.Balance > 10000, "the close");
        Assert.Equal(10080, emulator.Account.Balance, 6);
    }

    [Fact]
    public void DepositAndWithdrawal_AreAppliedOnTheNextBook_AWithdrawalAboveTheBalanceIsRefused()
    {
        using var emulator = new Emulator();
        var operations = emulator.Vendor.GetAccountOperations(CancellationToken.None);
        var deposit = operations[0];
        var withdraw = operations[1];

        void Run(TradingPlatform.BusinessLayer.Integration.MessageAccountOperation operation, double amount)
        {
            var settings = operation.Settings;
            settings[0].Value = emulator.Account;
            settings[1].Value = amount;
            settings[2].Value = new SelectItem("USD", "USD");
            operation.ExecuteHandler(settings);
        }

        Run(deposit, 500);
        Assert.Equal(10000, emulator.Account.Balance);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (99d, 5d) });
        Emulator.WaitFor(() => emulator.Account.Balance == 10500, "the deposit");

        Run(withdraw, 20000);
        Run(withdraw, 300);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (99d, 5d) });
        Emulator.WaitFor(() => emulator.Account.Balance != 10500, "the withdrawal");
        Assert.Equal(10200, emulator.Account.Balance);
    }

    [Fact]
    public void OcaGroup_TheFirstFillCancelsTheOthers_AGroupWithABadOrderIsRefusedWhole()
    {
        using var emulator = new Emulator();
        PlaceOrderRequestParameters Limit(Side side, double price, double quantity) => new()
        {
            Symbol = emulator.Symbol, Account = emulator.Account, Side = side, OrderTypeId = Emulator.Limit, Price = price, Quantity = quantity, TimeInForce = TimeInForce.GTC
        };

        var refused = emulator.Vendor.PlaceMultiOrder(new PlaceMultiOrderOrderRequestParameters
        {
            GroupOrderType = GroupOrderType.Oca,
            OrderParameters = new[] { Limit(Side.Buy, 99, 1), Limit(Side.Sell, 101, 0) }
        });
        Assert.Equal(TradingOperationResultStatus.Failure, refused.Status);
        Assert.Equal(DataChangeUtilities.냰(), refused.Message); // the zero-quantity refusal (a marker of the hidden text)

        var placed = emulator.Vendor.PlaceMultiOrder(new PlaceMultiOrderOrderRequestParameters
        {
            GroupOrderType = GroupOrderType.Oca,
            OrderParameters = new[] { Limit(Side.Buy, 99, 1), Limit(Side.Sell, 101, 1) }
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (98d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Orders.Length == 2, "the two group orders");

        emulator.Book(asks: new[] { (99d, 5d) }, bids: new[] { (98d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Orders.Length == 0, "the group to end");
        var position = emulator.Connection.BusinessObjects.Positions.Single();
        Assert.Equal((Side.Buy, 1d, 99d), (position.Side, position.Quantity, position.OpenPrice));
    }

    [Fact]
    public void CryptoAccount_AMarketSellAboveItsProductBalance_IsRefused()
    {
        using var emulator = new Emulator(adjust: snapshot =>
        {
            snapshot.AssetsMessages.Add(new MessageAsset { Id = "BTC", Name = "BTC", MinimumChange = 0.0001 });
            snapshot.SymbolMessages[0].ProductAssetId = "BTC";
            snapshot.CryptoAccounts = new() { new MessageCryptoAccount { AccountId = "C-1", AccountName = "C-1", AssetId = "USD" } };
            snapshot.AssetBalances = new()
            {
                new MessageCryptoAssetBalances { AccountId = "C-1", AssetId = "BTC", TotalBalance = 5, AvailableBalance = 5 },
                new MessageCryptoAssetBalances { AccountId = "C-1", AssetId = "USD", TotalBalance = 100000, AvailableBalance = 100000 }
            };
        });

        // One lot is 10 BTC, twice the 5 the account holds.
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = emulator.Symbol, Account = emulator.Connection.BusinessObjects.GetAccount("C-1"), Side = Side.Sell, OrderTypeId = Emulator.Market, Quantity = 1, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (99d, 5d) });

        Assert.Empty(Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = Emulator.Start, To = Emulator.Start.AddHours(1) }, emulator.Connection.Id));
    }

    [Fact]
    public void StopOut_WithASecondSymbolHoldingNoPosition_ClosesThePosition_AndTheEmulatorRunsOn()
    {
        using var emulator = new Emulator(adjust: snapshot => snapshot.SymbolMessages.Add(new MessageSymbol("NQ")
        {
            Name = "NQ", SymbolType = SymbolType.Futures, QuotingCurrencyAssetID = "USD", ProductAssetId = "USD",
            LotSize = 10, QuotingType = SymbolQuotingType.LotSize, NettingType = NettingType.OnePosition, VariableTickList = new List<VariableTick> { new(0.25) }
        }));

        // An order on the second symbol gives the account a position keeper there, with no position.
        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = emulator.Connection.BusinessObjects.GetSymbol("NQ"), Account = emulator.Account, Side = Side.Buy, OrderTypeId = Emulator.Limit, Quantity = 1, Price = 1, TimeInForce = TimeInForce.GTC
        });
        emulator.Place(Side.Buy, Emulator.Market, 20);
        emulator.Book(asks: new[] { (100d, 50d) }, bids: new[] { (99d, 50d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions.Length == 1, "the position");

        // A fall to 40 loses 20 * 10 * 60 = 12000, more than the 10000 balance.
        emulator.Book(asks: new[] { (41d, 50d) }, bids: new[] { (40d, 50d) });
        emulator.Book(asks: new[] { (41d, 50d) }, bids: new[] { (40d, 50d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Positions.Length == 0, "the stop-out");
    }

    [Fact]
    public void CancelledOrder_IsKeptInTheOrdersHistory()
    {
        using var emulator = new Emulator();
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (99d, 5d) });

        var placed = emulator.Place(Side.Buy, Emulator.Limit, 1, price: 90);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (99d, 5d) });
        Emulator.WaitFor(() => emulator.Connection.BusinessObjects.Orders.Length == 1, "the resting order");
        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(emulator.Connection.BusinessObjects.Orders.Single()).Status);
        emulator.Book(asks: new[] { (100d, 5d) }, bids: new[] { (99d, 5d) });

        var history = emulator.Connection.GetOrdersHistory(new OrdersHistoryRequestParameters { From = Emulator.Start, To = Emulator.Start.AddHours(1) });
        Assert.Contains(history, h => h.Id == placed.OrderId && h.Status == OrderStatus.Cancelled);
    }
}

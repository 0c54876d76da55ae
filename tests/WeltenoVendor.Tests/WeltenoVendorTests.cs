using com.prideren.rapi;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor.Tests;

/// <summary>
/// The broker's systems stood in by stubs/RApi's RServer at 127.0.0.1 (a user with an active and a closed account, the
/// ES and ZN December contracts, a route to CME only) and one connection of the part's Welteno vendor through the core; the
/// vendor's ConnectionConfigOverride points its engine there. Welteno's Connect has no licence check.
/// </summary>
public sealed class WeltenoFixture : IDisposable
{
    public const string User = "trader", Password = "secret", Address = "127.0.0.1:65110";
    public const string SymbolId = "ESZ6@CME";

    public RServer Server { get; } = new(Address);
    public Connection Connection { get; }

    public WeltenoFixture()
    {
        Server.AddUser(User, Password,
            new AccountInfo { AccountId = "A-1", AccountName = "Main", FcmId = "FCM", IbId = "IB", RmsInfo = new RmsInfo { Status = "active", Currency = "USD" } },
            new AccountInfo { AccountId = "A-2", AccountName = "Closed", FcmId = "FCM", IbId = "IB", RmsInfo = new RmsInfo { Status = "closed", Currency = "USD" } });
        Server.AddInstrument(new RefDataInfo
        {
            Exchange = "CME", Symbol = "ESZ6", ProductCode = "ES", InstrumentType = "Future", Description = "E-Mini S&P 500 Dec 2026",
            Currency = "USD", Expiration = "20261218", SinglePointValue = 50, IsTradable = true,
        }, 0.25);
        Server.AddInstrument(new RefDataInfo
        {
            Exchange = "CBOT", Symbol = "ZNZ6", ProductCode = "ZN", InstrumentType = "Future", Description = "10-Year T-Note Dec 2026",
            Currency = "USD", Expiration = "20261218", SinglePointValue = 1000, IsTradable = true,
        }, 0.015625);
        Server.AddTradeRoute("FCM", "CME", "globex");
        global::WeltenoVendor.WeltenoVendor.ConnectionConfigOverride = new WeltenoConnectionConfig
        {
            SystemName = "Local", GatewayName = "Test", sCnnctPt = Address, sMdCnnctPt = Address, sIhCnnctPt = Address, sPnLCnnctPt = Address,
        };

        Core.Instance.Initialize();
        Connection = CreateConnection(Password);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static Connection CreateConnection(string password)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "Welteno" && i.Name == "Welteno");
        info.Settings = new List<SettingItem>
        {
            new SettingItemGroup("ConnectionGroup", new List<SettingItem>
            {
                new SettingItemString("User", User),
                new SettingItemPassword("Password", new PasswordHolder(password)),
            }),
            new SettingItemGroup("AdditionalParametersGroup", new List<SettingItem>
            {
                new SettingItemBoolean("Load default symbols", false),
            }),
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public Symbol Symbol() => Connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = SymbolId });

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class WeltenoCollection : ICollectionFixture<WeltenoFixture>
{
    public const string Name = "Welteno";
}

[Collection(WeltenoCollection.Name)]
public sealed class WeltenoVendorTests
{
    private readonly WeltenoFixture fixture;

    public WeltenoVendorTests(WeltenoFixture fixture) => this.fixture = fixture;

    // Connect logs in to every system and the core loads the user's active accounts (the closed one is not asked for).
    [Fact]
    public void ConnectLoadsTheActiveAccounts()
    {
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        Assert.Equal(("A-1", "Main"), (account.Id, account.Name));
    }

    // A wrong password: the trading system's login fails and Connect tells why.
    [Fact]
    public void WrongPasswordIsRefused()
    {
        var result = WeltenoFixture.CreateConnection("wrong").Connect();

        Assert.False(result.Success);
        Assert.Contains("permission denied", result.Message);
    }

    // A symbol asked by id comes from its reference data and price increments.
    [Fact]
    public void SymbolInfoComesFromReferenceData()
    {
        var es = fixture.Symbol();

        Assert.Equal(("ESZ6", SymbolType.Futures, 0.25), (es.Name, es.SymbolType, es.TickSize));
        Assert.Equal(new DateTime(2026, 12, 18), es.ExpirationDate.Date);
    }

    // A subscription gets the best bid/ask and the trades the exchange prints.
    [Fact]
    public void QuotesAndTradesStream()
    {
        var es = fixture.Symbol();
        Quote quote = null;
        Last last = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        es.NewQuote += onQuote;
        es.NewLast += onLast;
        try
        {
            WeltenoFixture.WaitFor(() =>
            {
                fixture.Server.Quote("CME", "ESZ6", 6000, 12, 6000.25, 9);
                fixture.Server.Trade("CME", "ESZ6", 6000.25, 3, "B");
                return quote != null && last != null;
            }, "a quote and a trade");

            Assert.Equal((6000d, 12d, 6000.25, 9d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((6000.25, 3d), (last.Price, last.Size));
        }
        finally
        {
            es.NewQuote -= onQuote;
            es.NewLast -= onLast;
        }
    }

    // A market order is routed, filled at the ask and becomes a position.
    [Fact]
    public void MarketOrderIsFilledIntoAPosition()
    {
        var es = fixture.Symbol();
        fixture.Server.Quote("CME", "ESZ6", 6010, 5, 6010.5, 5);
        var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Account = fixture.Connection.BusinessObjects.Accounts.Single(), Symbol = es, Side = Side.Buy, Quantity = 2,
            OrderTypeId = "Market", TimeInForce = TimeInForce.Day,
        });
        Assert.Equal(TradingOperationResultStatus.Success, result.Status);

        WeltenoFixture.WaitFor(() => fixture.Connection.BusinessObjects.Positions.Any(p => p.Symbol.Id == WeltenoFixture.SymbolId), "the position");
        var position = fixture.Connection.BusinessObjects.Positions.Single(p => p.Symbol.Id == WeltenoFixture.SymbolId);
        Assert.Equal((Side.Buy, 2d, 6010.5), (position.Side, position.Quantity, position.OpenPrice));
    }

    // A resting limit order shows as working; cancelling it removes it.
    [Fact]
    public void LimitOrderIsCancelled()
    {
        var es = fixture.Symbol();
        fixture.Server.Quote("CME", "ESZ6", 6020, 5, 6020.25, 5);
        var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Account = fixture.Connection.BusinessObjects.Accounts.Single(), Symbol = es, Side = Side.Buy, Quantity = 1,
            OrderTypeId = "Limit", Price = 5900, TimeInForce = TimeInForce.Day,
        });
        Assert.Equal(TradingOperationResultStatus.Success, result.Status);
        WeltenoFixture.WaitFor(() => fixture.Connection.BusinessObjects.Orders.Any(o => o.Price == 5900), "the working order");
        var order = fixture.Connection.BusinessObjects.Orders.Single(o => o.Price == 5900);

        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order }).Status);
        WeltenoFixture.WaitFor(() => !fixture.Connection.BusinessObjects.Orders.Any(o => o.Price == 5900), "the order to go");
    }

    // An order on an exchange the account's FCM has no route to is refused before anything is sent.
    [Fact]
    public void OrderWithoutTradeRouteIsRefused()
    {
        var zn = fixture.Connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = "ZNZ6@CBOT" });
        var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Account = fixture.Connection.BusinessObjects.Accounts.Single(), Symbol = zn, Side = Side.Sell, Quantity = 1,
            OrderTypeId = "Market", TimeInForce = TimeInForce.Day,
        });

        Assert.Equal(TradingOperationResultStatus.Failure, result.Status);
        Assert.Equal("TradeRoute have not found", result.Message);
    }
}

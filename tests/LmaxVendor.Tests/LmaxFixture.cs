using Com.Lmax.Api;
using Com.Lmax.Api.OrderBook;
using LmaxServer;
using TradingPlatform.BusinessLayer;

namespace LmaxVendor.Tests;

/// <summary>
/// One replacement broker (EUR/USD, GBP/USD and 28 more currency pairs, so the instrument search takes two pages) and
/// one LmaxClient connected to it over the API (NET connection type, demo address pointed at the broker).
/// </summary>
public sealed class LmaxFixture : IDisposable
{
    public const string User = "trader";
    public const string Password = "secret";
    public const long EurUsd = 4001;
    public const long GbpUsd = 4002;

    public LmaxBroker Broker { get; } = new(User, Password);
    public LmaxClient Client { get; }
    public List<object> Messages { get; } = new();

    public LmaxFixture()
    {
        Core.Instance.Initialize();
        Broker.AddInstrument(Pair(EurUsd, "EUR/USD"));
        Broker.AddInstrument(Pair(GbpUsd, "GBP/USD"));
        for (int i = 0; i < 28; i++)
            Broker.AddInstrument(Pair(4100 + i, $"X{i:00}/USD"));

        LmaxClient.LMAX_DEMO_URL = Broker.Url;
        Client = new LmaxClient();
        Client.NewMessage += message => { lock (Messages) Messages.Add(message); };
        string error = null;
        Assert.True(Client.Connect(User, Password, LmaxClientConnectionType.NET, ref error, true, CancellationToken.None), error);
        Client.IsFirstAccountEvent = true;
    }

    public static Instrument Pair(long id, string name)
    {
        var instrument = new Instrument { Id = id, Name = name };
        instrument.Underlying.Symbol = name.Replace("/", "");
        instrument.Underlying.AssetClass = "CURRENCY";
        instrument.OrderBook.PriceIncrement = 0.00001m;
        instrument.OrderBook.QuantityIncrement = 0.1m;
        instrument.Contract.ContractSize = 10000m;
        instrument.Contract.Currency = "USD";
        instrument.Contract.UnitOfMeasure = name[..3];
        instrument.Commercial.AggressiveCommissionRate = 0.25m; // per 10,000 of notional
        instrument.Commercial.MinimumCommission = 0.01m;
        return instrument;
    }

    public T WaitForMessage<T>(Func<T, bool> match) where T : class
    {
        T found = null;
        Assert.True(SpinWait.SpinUntil(() =>
        {
            lock (Messages) found = Messages.OfType<T>().LastOrDefault(match);
            return found != null;
        }, TimeSpan.FromSeconds(60)), "Timed out waiting for " + typeof(T).Name);
        return found;
    }

    public void Dispose()
    {
        Client.Disconnect();
        Thread.Sleep(500);
        Broker.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class LmaxCollection : ICollectionFixture<LmaxFixture>
{
    public const string Name = "Lmax";
}

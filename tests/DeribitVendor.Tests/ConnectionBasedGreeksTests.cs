using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;

namespace DeribitVendor.Tests;

[Collection(DeribitCollection.Name)]
public sealed class ConnectionBasedGreeksTests
{
    private readonly DeribitFixture fixture;

    public ConnectionBasedGreeksTests(DeribitFixture fixture) => this.fixture = fixture;

    // Deribit's ticker carries the option's mark volatility, Greeks and day statistics; the strike (now one of the connection's symbols, so
    // its day bars reach it) keeps them and the option analytics' row, priced "Connection based", shows them (the model
    // refused every option and gave NaN). On a connection of its own: the fixture's lists no strike.
    [Fact]
    public void The_option_row_priced_connection_based_shows_the_volatility_and_greeks_deribit_sends()
    {
        var connection = BehindGuardDeribitVendor.CreateConnection(fixture.Server.Url, DeribitFixture.ClientId, DeribitFixture.Secret);
        Assert.True(connection.Connect().Success);
        var call = connection.GetStrikes(new GetStrikesRequestParameters { UnderlierId = "BTC-27DEC24" }).Single();
        DayBarHandler onDayBar = (_, _) => { };
        call.NewDayBar += onDayBar;
        try
        {
            fixture.Server.AddTrade(call.Id, DateTime.UtcNow.AddHours(-1), 0.05m, 3, true);
            fixture.Server.AddTrade(call.Id, DateTime.UtcNow.AddMinutes(-1), 0.07m, 2, false);
            fixture.WaitFor(() => fixture.Server.PublishTicker(call.Id, DateTime.UtcNow, 65, 0.4, 0.0001, -20, 30, 5) > 0
                && new[] { call.IV, call.Delta, call.Gamma, call.Theta, call.Vega, call.Rho }.All(v => !double.IsNaN(v)), "the option's volatility and Greeks");
            // the ticker's day statistics (the part's Ticker) make the day bar's high, low and volume
            Assert.Equal((0.07, 0.05, 5d), (call.High, call.Low, call.Volume));

            // 046's option desk row (internal to its assembly) as the option analytics panel ticks it
            var type = Assembly.Load("TradingPlatform.PresentationLayer.Panels").GetType("OptionAnalyticsPanel.OptionDeskVerticalTableItem")!;
            var row = Activator.CreateInstance(type)!;
            type.GetProperty("CallSymbol")!.SetValue(row, call);
            type.GetField("NeedRecalculateGreeks")!.SetValue(row, true);
            type.GetMethod("Tick")!.Invoke(row, new object[] { PriceModel.CreateModel(PriceModels.ConnectionBased), OptionPriceType.Ask, 0.05 });
            double Value(string name) => (double)type.GetProperty(name)!.GetValue(row)!;

            Assert.Equal(new[] { 0.65, 0.4, 0.0001, -20, 30, 5 }, new[] { "CallIV", "CallDelta", "CallGamma", "CallTheta", "CallVega", "CallRho" }.Select(Value));
        }
        finally
        {
            call.NewDayBar -= onDayBar;
            connection.Disconnect();
        }
    }
}

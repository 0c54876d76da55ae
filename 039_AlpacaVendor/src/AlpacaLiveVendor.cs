/*
 * Binds AlpacaBroker to Alpaca's live environment, passing every constructor argument unchanged to
 * the base constructor.
 */
using Alpaca.Markets;

namespace AlpacaVendor;

internal class AlpacaLiveVendor(SecretKey secretKey, MarketDataFeed feed, Adjustment adjustment, Uri? uri, bool firstFlag, bool secondFlag, bool thirdFlag) : Broker.AlpacaBroker(secretKey, feed, adjustment, uri, firstFlag, secondFlag, thirdFlag)
{
    protected override IEnvironment Environment => Alpaca.Markets.Environments.Live;
}

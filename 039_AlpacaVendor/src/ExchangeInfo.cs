/*
 * Pairs an Exchange value with short and long names; Id is that enum's integer value, and
 * properties are only privately settable.
 */
using Alpaca.Markets;

namespace AlpacaVendor;

internal class ExchangeInfo(Exchange exchange, string shortName, string longName)
{
    public int Id { get; private set; } = (int)exchange;
    public Exchange Type { get; private set; } = exchange;
    public string ShortName { get; private set; } = shortName;
    public string LongName { get; private set; } = longName;
}

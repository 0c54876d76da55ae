using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer.Serialization;

public partial class SnapshotData
{
    /// <summary>
    /// The snapshot of a replay or simulator connection as 007's simulation controls build it: the symbol messages and
    /// day bars of each chosen row are given by the row's id, under which the connection serves that symbol (the rows'
    /// fees, clearing and simulated symbols are looked up by it), so each message takes its row's id.
    /// </summary>
    public static SnapshotData Create(IEnumerable<MessageSymbol> symbols, IEnumerable<MessageAsset> assets, IEnumerable<MessageExchange> exchanges,
        IEnumerable<DayBar> dayBars, IEnumerable<MessageAccount> accounts, IEnumerable<MessageCryptoAccount> cryptoAccounts,
        IEnumerable<MessageCryptoAssetBalances> cryptoAssetBalances, IEnumerable<MessageOptionSerie> optionSeries,
        IEnumerable<MessageSessionsContainer> sessionContainers, IDictionary<string, MessageSymbol> symbolMessages, IDictionary<string, DayBar> dayBarMessages)
    {
        foreach (var pair in symbolMessages ?? new Dictionary<string, MessageSymbol>())
            pair.Value.Id = pair.Key;
        foreach (var pair in dayBarMessages ?? new Dictionary<string, DayBar>())
            pair.Value.SymbolId = pair.Key;

        return Create(symbols, assets, exchanges, dayBars, accounts, cryptoAccounts, cryptoAssetBalances, optionSeries, sessionContainers);
    }
}

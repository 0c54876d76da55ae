using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>The rest of a connection's state an emulated broker starts from.</summary>
public partial class SnapshotData
{
    public List<MessageAsset> AssetsMessages { get; set; } = new();
    public List<MessageExchange> ExchangeMessages { get; set; } = new();
    public List<MessageCryptoAccount> CryptoAccounts { get; set; }
    public List<MessageCryptoAssetBalances> AssetBalances { get; set; }
    public List<MessageOptionSerie> OptionSeries { get; set; } = new();
    public List<MessageSessionsContainer> SessionsContainers { get; set; } = new();
    public List<DayBar> DayBars { get; set; } = new();

    /// <summary>A snapshot of the given messages (a null list stays empty).</summary>
    public static SnapshotData Create(IEnumerable<MessageSymbol> symbols, IEnumerable<MessageAsset> assets, IEnumerable<MessageExchange> exchanges,
        IEnumerable<DayBar> dayBars, IEnumerable<MessageAccount> accounts, IEnumerable<MessageCryptoAccount> cryptoAccounts,
        IEnumerable<MessageCryptoAssetBalances> assetBalances, IEnumerable<MessageOptionSerie> optionSeries, IEnumerable<MessageSessionsContainer> sessionsContainers)
    {
        return new SnapshotData
        {
            SymbolMessages = symbols?.ToList() ?? new(),
            AssetsMessages = assets?.ToList() ?? new(),
            ExchangeMessages = exchanges?.ToList() ?? new(),
            DayBars = dayBars?.ToList() ?? new(),
            AccountMessages = accounts?.ToList() ?? new(),
            CryptoAccounts = cryptoAccounts?.ToList() ?? new(),
            AssetBalances = assetBalances?.ToList() ?? new(),
            OptionSeries = optionSeries?.ToList() ?? new(),
            SessionsContainers = sessionsContainers?.ToList() ?? new(),
        };
    }
}

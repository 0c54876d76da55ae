namespace TradingPlatform.BusinessLayer;

/// <summary>Side that started a trade.</summary>
public enum AggressorFlag
{
    NotSet,
    Buy,
    Sell,
    None,
    NonQuoted,
    Unknown,
    BuyAgressorFlag = Buy,
    SellAgressorFlag = Sell,
    BuyAggressor = Buy,
    SellAggressor = Sell,
    NoFlag = NotSet,
}

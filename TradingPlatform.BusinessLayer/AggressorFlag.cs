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
    // 046's time and sales: a trade without a flag
    Undefined = NotSet,
}

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// The variables a webhook message can name in braces (e.g. {ask}); each is its description, the lower-case name of the
/// member (the lookup lower-cases the name it finds).
/// </summary>
public enum Variable
{
    [Description("ask")]
    Ask,
    [Description("asksize")]
    AskSize,
    [Description("bid")]
    Bid,
    [Description("bidsize")]
    BidSize,
    [Description("change")]
    Change,
    [Description("changepercentage")]
    ChangePercentage,
    [Description("connectionname")]
    ConnectionName,
    [Description("description")]
    Description,
    [Description("exchange")]
    Exchange,
    [Description("expirationdate")]
    ExpirationDate,
    [Description("fundingrate")]
    FundingRate,
    [Description("high")]
    High,
    [Description("lastdatetime")]
    LastDateTime,
    [Description("lastprice")]
    LastPrice,
    [Description("lastsize")]
    LastSize,
    [Description("low")]
    Low,
    [Description("mark")]
    Mark,
    [Description("marksize")]
    MarkSize,
    [Description("name")]
    Name,
    [Description("open")]
    Open,
    [Description("openinterest")]
    OpenInterest,
    [Description("prevclose")]
    PrevClose,
    [Description("prevsettlement")]
    PrevSettlement,
    [Description("quoteassetvolume")]
    QuoteAssetVolume,
    [Description("strikeprice")]
    StrikePrice,
    [Description("symboltype")]
    SymbolType,
    [Description("underliername")]
    UnderlierName,
    [Description("vwap")]
    VWAP,
    [Description("volume")]
    Volume,
}

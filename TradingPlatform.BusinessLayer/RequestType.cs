namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of a request to a vendor.</summary>
public enum RequestType
{
    PlaceOrder,
    ModifyOrder,
    CancelOrder,
    ClosePosition,
    ExecuteCustom,
    SearchSymbols,
    GetSymbol,
    GetOptionSeries,
    GetStrikes,
    GetFutureContracts,
    PlaceMultiOrder,
    GetNews,
    GetNewsArticleContent,
    SubscribeNews,
    // the name 035's QUAREVIA order types use
    NewOrder = PlaceOrder,
    UpdateOrder = ModifyOrder, // the copy-trading panel's name (lct)
    Place = PlaceOrder, // the chart trading tools' name
}

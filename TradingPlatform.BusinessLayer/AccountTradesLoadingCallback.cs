namespace TradingPlatform.BusinessLayer;

using TradingPlatform.BusinessLayer.Integration;

/// <summary>Takes one part of the account's trades as they load; isLast marks the final part.</summary>
public delegate void AccountTradesLoadingCallback(IList<MessageTrade> trades, bool isLast);

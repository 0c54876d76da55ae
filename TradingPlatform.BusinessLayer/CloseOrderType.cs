namespace TradingPlatform.BusinessLayer;

/// <summary>Which closing order of a position a bracket is.</summary>
public enum CloseOrderType
{
    StopLoss,
    TakeProfit,
    SL = StopLoss, // the orders panel's names
    TP = TakeProfit,
    Sl = StopLoss, // the chart's cancel-bracket command's name
}

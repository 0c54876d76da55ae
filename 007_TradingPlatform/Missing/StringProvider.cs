// Chart centre: stand-in for the hidden string holder StringProvider the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class StringProvider
{
    public const string PressCtlrAndClickToTradeChartElementsToChangePrice = "{StringProvider.PressCtlrAndClickToTradeChartElementsToChangePrice}";
    public const string PressCtrlAndClickToTradeChartElementsToChangeStopLimit = "{StringProvider.PressCtrlAndClickToTradeChartElementsToChangeStopLimit}";
    public const string TradingMode_PressShiftAndCtrlToViewOpenOrdersThatDoesNotMatchWithCurrentSymbol = "{StringProvider.TradingMode_PressShiftAndCtrlToViewOpenOrdersThatDoesNotMatchWithCurrentSymbol}";
    public const string TradingMode_PressShiftForSelectingMultipleObjects = "{StringProvider.TradingMode_PressShiftForSelectingMultipleObjects}";
}

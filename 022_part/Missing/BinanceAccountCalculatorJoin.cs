namespace BinanceVendor;

using BinanceAPI.Models.MarketData;
using TradingPlatform.BusinessLayer;

/// <summary>The calculation service's members under the names the futures trading vendor (BinanceOrderVendor) calls.</summary>
internal static class BinanceAccountCalculatorJoin
{
    public static double CalculatePnL(this 낙.IBinanceCalculationService calculator, Side side, double quantity, double contractSize, double openPrice, double closePrice)
        => calculator.Calculate(side, quantity, contractSize, openPrice, closePrice);

    public static double CalculateMargin(this 낙.IBinanceCalculationService calculator, double quantity, double contractSize, double price, int leverage)
        => calculator.Calculate(quantity, contractSize, price, leverage);

    public static string GetSettlementAssetId(this 낙.IBinanceCalculationService calculator, BinanceSymbol symbol) => calculator.GetSymbolName(symbol);

    public static double CalculateMargin(this 낙.IBinanceCalculationService calculator, Trading.OrderMarginRequest order) => calculator.Calculate(order);
}

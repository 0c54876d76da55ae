// One portfolio line (contract, position, prices, PnL, account), as the wrapper's updatePortfolio/positionMulti pass it.
using IBApi;

namespace InteractiveBrokersVendor;

internal sealed class IBMessageUpdatePortfolio : IBMessage
{
    public readonly Contract Contract;
    public readonly decimal Position;
    public readonly double MarketPrice;
    public readonly double MarketValue;
    public readonly double AverageCost;
    public readonly double UnrealizedPnl;
    public readonly double RealizedPnl;
    public readonly string AccountName;

    public IBMessageUpdatePortfolio(Contract contract, decimal position, double marketPrice, double marketValue, double averageCost,
        double unrealizedPnl, double realizedPnl, string accountName)
    {
        Contract = contract;
        Position = position;
        MarketPrice = marketPrice;
        MarketValue = marketValue;
        AverageCost = averageCost;
        UnrealizedPnl = unrealizedPnl;
        RealizedPnl = realizedPnl;
        AccountName = accountName;
    }
}

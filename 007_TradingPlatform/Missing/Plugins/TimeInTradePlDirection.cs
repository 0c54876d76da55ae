namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>Which positions a time-in-trade alert watches: any, those in profit, those at a loss.</summary>
public enum TimeInTradePlDirection
{
    All,
    Win,
    Loose,
    Positive = Win, // the P/L alert manager's names
    Negative = Loose,
}

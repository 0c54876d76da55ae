namespace TradingPlatform.BusinessLayer;

public enum HeikenAshiSource
{
    Tick,
    Min,
    Volume,
}

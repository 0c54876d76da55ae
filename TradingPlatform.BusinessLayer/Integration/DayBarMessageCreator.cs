namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A maker of day bars for vendors whose feed sends none; Initialize readies it before use.</summary>
public abstract class DayBarMessageCreator
{
    public abstract void Initialize();
}

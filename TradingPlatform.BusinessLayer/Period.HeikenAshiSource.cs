namespace TradingPlatform.BusinessLayer;

public partial struct Period
{
    /// <summary>A period of a Heiken-Ashi time source (its units line up with <see cref="BasePeriod"/>).</summary>
    public Period(HeikenAshiSource source, int periodMultiplier)
        : this((BasePeriod)source, periodMultiplier)
    {
    }
}

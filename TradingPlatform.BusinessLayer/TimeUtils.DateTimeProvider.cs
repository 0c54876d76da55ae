namespace TradingPlatform.BusinessLayer;

public sealed partial class TimeUtils : ICurrentDateTimeProvider
{
}

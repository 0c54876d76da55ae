namespace TradingPlatform.BusinessLayer;

/// <summary>A day without trading of a sessions container.</summary>
public class HolidayInfo
{
    public string Name { get; set; }
    public DateTime Date { get; set; }
}

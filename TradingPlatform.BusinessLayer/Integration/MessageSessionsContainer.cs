namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A vendor's trading schedule: sessions sets by days of week or certain dates, and holidays.</summary>
public class MessageSessionsContainer : Message
{
    public string Id { get; set; }
    public string Name { get; set; }
    public string Description { get; set; }
    public SessionsSet[] SessionsSets { get; set; } = Array.Empty<SessionsSet>();
    public HolidayInfo[] Holidays { get; set; }
}

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A trading session by times of day (UTC): from the start time up to (not including) the end time; an end at or
/// before the start runs over midnight.
/// </summary>
public partial class Session : ISession
{
    public string Name { get; set; }
    public SessionType Type { get; set; }
    public TimeSpan OpenTime { get; set; }
    public TimeSpan CloseTime { get; set; }
    public bool IsPrimary { get; set; }

    public Session()
    {
    }

    public Session(string name, TimeSpan startTime, TimeSpan endTime, SessionType type, bool isPrimary = true)
    {
        this.Name = name;
        this.OpenTime = startTime;
        this.CloseTime = endTime;
        this.Type = type;
        this.IsPrimary = isPrimary;
    }

    public bool ContainsDate(DateTime utc)
    {
        var time = utc.TimeOfDay;
        return this.OpenTime < this.CloseTime
            ? time >= this.OpenTime && time < this.CloseTime
            : time >= this.OpenTime || time < this.CloseTime;
    }

    public override string ToString() => $"{this.Name} {this.OpenTime}-{this.CloseTime} {this.Type}";
}

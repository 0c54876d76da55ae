using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A time zone the platform shows times in: its kind and the system zone behind it.</summary>
[ProtoContract]
public partial class TimeZone
{
    [ProtoMember(1)]
    public TimeZoneType TimeZoneType { get; set; }

    [ProtoMember(2)]
    public string Id
    {
        get => this.TimeZoneInfo?.Id;
        set => this.TimeZoneInfo = string.IsNullOrEmpty(value) ? TimeZoneInfo.Utc : FindTimeZone(value);
    }

    public TimeZoneInfo TimeZoneInfo { get; private set; }

    public string ShortName => this.TimeZoneInfo?.Id;

    public TimeZone()
        : this(TimeZoneType.Utc, TimeZoneInfo.Utc)
    { }

    public TimeZone(TimeZoneType type, TimeZoneInfo timeZoneInfo)
    {
        this.TimeZoneType = type;
        this.TimeZoneInfo = timeZoneInfo ?? TimeZoneInfo.Utc;
    }

    public static TimeZone Utc => new(TimeZoneType.Utc, TimeZoneInfo.Utc);
    public static TimeZone Local => new(TimeZoneType.Local, TimeZoneInfo.Local);

    public DateTime ConvertFromUTC(DateTime utc) => TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(utc, DateTimeKind.Utc), this.TimeZoneInfo);

    public DateTime ConvertToUTC(DateTime time) => TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(time, DateTimeKind.Unspecified), this.TimeZoneInfo);

    public DateTime GetCurrentTime() => this.ConvertFromUTC(DateTime.UtcNow);

    public override bool Equals(object obj) => obj is TimeZone other && other.TimeZoneType == this.TimeZoneType && other.Id == this.Id;
    public override int GetHashCode() => HashCode.Combine(this.TimeZoneType, this.Id);
    public override string ToString() => this.TimeZoneInfo?.DisplayName ?? this.Id;

    private static TimeZoneInfo FindTimeZone(string id)
    {
        try
        {
            return TimeZoneInfo.FindSystemTimeZoneById(id);
        }
        catch (TimeZoneNotFoundException)
        {
            return TimeZoneInfo.Utc;
        }
    }
}

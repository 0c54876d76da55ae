namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The vendors' form of a session given by its own start and end moments (056 builds market hours so): pre- and
/// after-market flags set the session type; Start/End keep the moments and their UTC time of day opens and closes it.
/// </summary>
public partial class Session
{
    private DateTime start;
    private DateTime end;

    public DateTime Start
    {
        get => this.start;
        set { this.start = value; this.OpenTime = value.ToUniversalTime().TimeOfDay; }
    }

    public DateTime End
    {
        get => this.end;
        set { this.end = value; this.CloseTime = value.ToUniversalTime().TimeOfDay; }
    }

    public bool IsPreMarketSession
    {
        get => this.Type == SessionType.PreMarket;
        set { if (value) this.Type = SessionType.PreMarket; else if (this.Type == SessionType.PreMarket) this.Type = SessionType.Main; }
    }

    public bool IsAfterMarketSession
    {
        get => this.Type == SessionType.PostMarket;
        set { if (value) this.Type = SessionType.PostMarket; else if (this.Type == SessionType.PostMarket) this.Type = SessionType.Main; }
    }
}

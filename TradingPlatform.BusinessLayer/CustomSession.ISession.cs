namespace TradingPlatform.BusinessLayer;

/// <summary>A custom session is the session its container finds for a time (<see cref="ISessionsContainer.GetSessionForDate"/>).</summary>
public partial class CustomSession : ISession
{
    /// <summary>Today's open and close as times of day (UTC), as last worked out by RecalculateOpenCloseTime.</summary>
    TimeSpan ISession.OpenTime => this.OpenTime.TimeOfDay;
    TimeSpan ISession.CloseTime => this.CloseTime.TimeOfDay;

    bool ISession.ContainsDate(DateTime utc) => !this.GetIntervalContaining(utc).IsEmpty;
}

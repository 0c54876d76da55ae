using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer.Misc;

/// <summary>
/// Follows a history's times through the sessions of its sessions container: each time moved to reports whether it opened
/// a new session (PreSessionStart), lies past the end of the session before it (RegularSessionEnd) or stays in the same
/// session (None). Without a sessions container every time is in one endless session.
/// </summary>
public class SessionTransitionMonitor
{
    private readonly ISessionsContainer sessionsContainer;
    private Interval<DateTime> currentSession;

    public SessionStatus SessionStatus { get; private set; }

    public SessionTransitionMonitor(ISessionsContainer sessionsContainer)
    {
        this.sessionsContainer = sessionsContainer;
    }

    /// <summary>Moves to the time (UTC); true where that changed the session status.</summary>
    public bool TryTransitSession(DateTime time)
    {
        var previous = this.SessionStatus;
        if (this.sessionsContainer == null)
            return false;

        var session = this.sessionsContainer.GetSessionInterval(DateTime.SpecifyKind(time, DateTimeKind.Utc));
        if (session.IsEmpty)
            this.SessionStatus = this.currentSession.IsEmpty && previous != SessionStatus.RegularSessionEnd ? SessionStatus.None : SessionStatus.RegularSessionEnd;
        else
            this.SessionStatus = session.Equals(this.currentSession) ? SessionStatus.None : SessionStatus.PreSessionStart;
        this.currentSession = session;
        return this.SessionStatus != previous;
    }

    /// <summary>
    /// The start of the session that holds the time (default: of the session last moved to), the point bars count from;
    /// default where no session holds it.
    /// </summary>
    public DateTime GetCurrentStartingPoint(DateTime time)
    {
        if (this.sessionsContainer == null)
            return default;
        var session = time == default ? this.currentSession : this.sessionsContainer.GetSessionInterval(DateTime.SpecifyKind(time, DateTimeKind.Utc));
        return session.IsEmpty ? default : session.From;
    }
}

namespace TradingPlatform.BusinessLayer;

/// <summary>The active sessions of a sessions container (007's simulation controls look for a clearing session).</summary>
public static class SessionsContainerActiveSessions
{
    extension(ISessionsContainer container)
    {
        public IEnumerable<ISession> ActiveSessions => container is CustomSessionsContainer custom
            ? custom.Sessions.Where(s => s.IsActive).Cast<ISession>()
            : Enumerable.Empty<ISession>();
    }
}

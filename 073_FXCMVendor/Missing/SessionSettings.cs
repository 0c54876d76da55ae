namespace 냎
{
    /// <summary>
    /// The vendor's session settings: the part's own SessionProperties (created from the
    /// logged-in session; properties read by name with a text or number default).
    /// </summary>
    internal sealed class SessionSettings
    {
        private readonly SessionProperties properties;

        private SessionSettings(SessionProperties properties) => this.properties = properties;

        internal static SessionSettings Create(fxcore2.O2GSession session) => new(SessionProperties.Create(session));

        internal string GetProperty(string name, string defaultValue) => properties.GetProperty(name, defaultValue);

        internal int GetProperty(string name, int defaultValue) => properties.GetProperty(name, defaultValue);
    }
}

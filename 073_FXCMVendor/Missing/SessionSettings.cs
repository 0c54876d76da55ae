namespace 냎
{
    /// <summary>
    /// The vendor's session settings under their obfuscated names: the part's own SessionProperties (created from the
    /// logged-in session; properties read by name with a text or number default).
    /// </summary>
    internal sealed class SessionSettings
    {
        private readonly SessionProperties properties;

        private SessionSettings(SessionProperties properties) => this.properties = properties;

        internal static SessionSettings 낿(fxcore2.O2GSession session) => new(SessionProperties.Create(session));

        internal string 낿(string name, string defaultValue) => properties.GetProperty(name, defaultValue);

        internal int 낿(string name, int defaultValue) => properties.GetProperty(name, defaultValue);
    }
}

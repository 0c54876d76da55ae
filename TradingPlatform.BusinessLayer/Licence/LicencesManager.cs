namespace TradingPlatform.BusinessLayer.Licence;

// Stand-in for the licence and sign-in server, which is not here: this is the program's licence client, and the
// server's answer is always "refused". So the user holds no licence rule, GetLicenceRuleItem returns null for every
// key, and whatever sits behind a licence rule is refused.

/// <summary>
/// The program's licence client: it signs in to the licence server and holds the licence rules the server grants.
/// </summary>
public partial class LicencesManager
{
    private readonly object locker = new();
    private readonly Dictionary<string, LicenceItem> items = new();

    /// <summary>The text the server refused with.</summary>
    public const string RefusedText = "The licence server refused the request (no licence server is available)";

    /// <summary>The state of the link to the licence server.</summary>
    public ConnectionState State { get; private set; } = ConnectionState.Disconnected;

    /// <summary>Why the last request to the licence server failed.</summary>
    public string LastErrorText { get; private set; }

    public event Action<LicencesManager> StateChanged;
    public event Action<LicencesManager> LicenceRulesUpdated;

    /// <summary>The licence rules the server granted.</summary>
    public IEnumerable<LicenceItem> AllLicenceItems
    {
        get
        {
            lock (this.locker)
                return this.items.Values.ToArray();
        }
    }

    /// <summary>The granted rule of that key, or null where the licence does not hold it.</summary>
    public LicenceItem GetLicenceRuleItem(string licenceKey)
    {
        if (licenceKey == null)
            return null;
        lock (this.locker)
            return this.items.TryGetValue(licenceKey, out var item) && (item.ExpirationDate == default || item.ExpirationDate > DateTime.UtcNow) ? item : null;
    }

    /// <summary>Signs in to the licence server; its answer here is always "refused", so no rule is granted.</summary>
    public ConnectionResult ConnectToAuthServer()
    {
        this.ChangeState(ConnectionState.Connecting);
        var answer = this.AskServer();
        if (!answer.Success)
        {
            this.LastErrorText = answer.Message;
            lock (this.locker)
                this.items.Clear();
            this.ChangeState(ConnectionState.Disconnected);
            this.LicenceRulesUpdated?.Invoke(this);
        }
        return answer;
    }

    /// <summary>The licence server's answer: it is not here, its stand-in always refuses.</summary>
    private ConnectionResult AskServer() => ConnectionResult.CreateFail(RefusedText);

    private void ChangeState(ConnectionState state)
    {
        if (this.State == state)
            return;
        this.State = state;
        this.StateChanged?.Invoke(this);
    }
}

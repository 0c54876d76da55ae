/*
 * Groups the license string with the REST and websocket endpoint addresses into an object whose
 * values are fixed at construction, since every setter is private and only the constructor assigns
 * them.
 */
namespace LorneRixClient;

internal class ConnectionSettings
{
    /// <summary>
    /// A fixed client name that callers can read without an instance because it is a const.
    /// </summary>
    public const string ClientName = "Quantower";

    private string license;

    private string restEndpoint;

    private string wsEndpoint;

    public string License
    {
        get
        {
            return license;
        }
        private set
        {
            license = value;
        }
    }

    public string RESTEndpoint
    {
        get
        {
            return restEndpoint;
        }
        private set
        {
            restEndpoint = value;
        }
    }

    public string WSEndpoint
    {
        get
        {
            return wsEndpoint;
        }
        private set
        {
            wsEndpoint = value;
        }
    }

    public ConnectionSettings(string license, string restEndpoint, string wsEndpoint)
    {
        License = license;
        RESTEndpoint = restEndpoint;
        WSEndpoint = wsEndpoint;
    }
}

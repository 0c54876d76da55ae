using BybitV5API.Utils;

namespace BybitV5Vendor
{
  //------------------------
  internal class BybitEnvironmentSettings :
    IBybitClientSettings
  {
    //---------------------------------------
    private const string s_HTTPS = "https://";
    private const string s_WSS = "wss://";

    //---------------------------------------
    private readonly bool _isTestnet, _isDemo;
    /// <summary>
    /// These URLs are settable, so a caller can overwrite or null out what the constructor built.
    /// </summary>
    private string? _rest, _spotWss, _perpetualWss, _inverseWss, _optionsWss;
    /// <summary>
    /// Readonly: only the constructor assigns these, which keeps the private and trading streams
    /// tied to the private host.
    /// </summary>
    private readonly string _privateWss, _tradingWss;

    //---------------------------------------
    private bool _useSpot, _useInverse, _useLinear, _useOptions;
    /// <summary>
    /// Credentials start as null and stay null until a caller assigns them.
    /// </summary>
    private string? _apiKey, _secretKey;

    //---------------------------------------
    private string? _siteId;

    //---------------------------------------
    public bool IsTestnet { get => _isTestnet; }

    public bool IsDemo { get => _isDemo; }

    public string? Rest { get => _rest; set => _rest = value; }

    public string? SpotWss { get => _spotWss; set => _spotWss = value; }

    public string? PerpetualWss { get => _perpetualWss; set => _perpetualWss = value; }

    public string? InverseWss { get => _inverseWss; set => _inverseWss = value; }

    public string? OptionsWss { get => _optionsWss; set => _optionsWss = value; }

    public string PrivateWss { get => _privateWss; }

    public string TradingWss { get => _tradingWss; }

    public bool UseSpot { get => _useSpot; set => _useSpot = value; }

    public bool UseInverse { get => _useInverse; set => _useInverse = value; }

    public bool UseLinear { get => _useLinear; set => _useLinear = value; }

    public bool UseOptions { get => _useOptions; set => _useOptions = value; }

    public string? ApiKey { get => _apiKey; set => _apiKey = value; }

    public string? SecretKey { get => _secretKey; set => _secretKey = value; }

    public string? SiteId { get => _siteId; set => _siteId = value; }

    /// <summary>
    /// The backing field is declared below and defaults to false.
    /// </summary>
    public bool LoadOpenInterest { get => _loadOpenInterest; set => _loadOpenInterest = value; }

    //---------------------------------------
    private bool _loadOpenInterest;

    //---------------------------------------
    private readonly string _serverTimeRest;

    //---------------------------------------
    public string ServerTimeRest { get => _serverTimeRest; }

    //---------------------------------------
    public BybitEnvironmentSettings(
      string restHost, string publicWssHost, string privateWssHost, string serverTimeHost, bool isTestnet, bool isDemo, string siteId
    )
    {
      //---------------------------------------
      Rest = $"{s_HTTPS}{restHost}";
      // Server time is read from its own host, which need not be the same as restHost.
      _serverTimeRest = $"{s_HTTPS}{serverTimeHost}";

      //---------------------------------------
      SpotWss = $"{s_WSS}{publicWssHost}/spot";
      PerpetualWss = $"{s_WSS}{publicWssHost}/linear";
      InverseWss = $"{s_WSS}{publicWssHost}/inverse";
      OptionsWss = $"{s_WSS}{publicWssHost}/option";

      //---------------------------------------
      _privateWss = $"{s_WSS}{privateWssHost}/private";
      _tradingWss = $"{s_WSS}{privateWssHost}/trade";

      //---------------------------------------
      _isTestnet = isTestnet;
      _isDemo = isDemo;
      SiteId = siteId;
    }
  }
}

/*
 * Defines request objects for the streaming socket: a generic envelope with service, request id,
 * command, account, source and a typed parameters object. Subclasses fix the parameter type for
 * login, subscription and futures chart history. Only the login request presets its service and
 * command, from a.metodsAndReqsNames, so callers must set both on the other two.
 */
namespace TDAmeritradeVendor;

/// <summary>
/// Common class with all Vendor requests, SocketData
/// <see href="https://developer.tdameritrade.com/content/streaming-data#_Toc504640607"/>
/// </summary>
public abstract class SocketBaseRequest<T>
{
    public string service { get; set; }
    public int requestid { get; set; }
    public string command { get; set; }
    public string account { get; set; }
    public string source { get; set; }
    /// <summary>
    /// Its type comes from T, which each subclass fixes to its own parameter class.
    /// </summary>
    public T parameters { get; set; }
}

/// <summary>
/// <see href="https://developer.tdameritrade.com/content/streaming-data#_Toc504640610"/>
/// </summary>
public class SocketLoginRequest : SocketBaseRequest<LoginParamters>
{
    /// <summary>
    /// Presets service and command, so a caller only fills in the request id, account, source and
    /// parameters.
    /// </summary>
    public SocketLoginRequest()
    {
        service = a.metodsAndReqsNames.admin;
        command = a.metodsAndReqsNames.login;
    }
}

/// <summary>
/// <see href="https://developer.tdameritrade.com/content/streaming-data#_Toc504640611"/>
/// </summary>
public class SocketSubscribeRequest : SocketBaseRequest<SubscribeParamers>
{
}

/// <summary>
/// <see href="https://developer.tdameritrade.com/content/streaming-data#_Toc504640619"/>
/// </summary>
public class SocketGetChartHistoryFutures : SocketBaseRequest<GetChartHistoryFuturesParamers>
{
}

/// <summary>
/// <see href="https://developer.tdameritrade.com/content/streaming-data#_Toc504640610"/>
/// </summary>
public class LoginParamters
{
    public string token { get; set; }
    public string version { get; set; }
    public string credential { get; set; }
}

/// <summary>
/// <see href="https://developer.tdameritrade.com/content/streaming-data#_Toc504640611"/>
/// </summary>
public class SubscribeParamers
{
    public string keys { get; set; }
    public string fields { get; set; }
}

/// <summary>
/// <see href="https://developer.tdameritrade.com/content/streaming-data#_Toc504640619"/>
/// </summary>
public class GetChartHistoryFuturesParamers
{
    public string symbol { get; set; }
    public string frequency { get; set; }
    public string period { get; set; }
    /// <summary>
    /// Unlike the other properties, these are upper-case and held as strings, so callers must
    /// format the time values themselves.
    /// </summary>
    public string START_TIME { get; set; }
    public string END_TIME { get; set; }
}

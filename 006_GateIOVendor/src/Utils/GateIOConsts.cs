using GateIOVendor.API;
using TradingPlatform.BusinessLayer;

namespace GateIOVendor.Utils;

/// <summary>
/// Shared names, endpoints and settings keys for the Gate.io connection.
/// </summary>
internal class GateIOConsts
{
    public const string VendorName = "GateIO";
    public const string VendorDisplayName = "Gate.io";
    public const string OneString = "1";
    public const string Error = "error";
    //app messages
    public const string TradingInfoGroup = "#20.Trading info";
    public const string AdditionalInfoGroup = "#30. Additional info";
    public const string StatisticalData = "Statistical data";
    //connection point
    public const string InfoConnection = "Info";
    public const string TradingConnection = "Trading";
    //SymbolType
    public const string Futures = "Futures";
    /// <summary>
    /// These strings keep their spelling as written, because other code may match them exactly.
    /// </summary>
    public const string SpotExchange = "SpotExhange";
    public const string FuturesUsdtExchange = "FuturesUSDTExhange";
    public const string FuturesBtcExchange = "FuturesBTCExhange";
    //end point
    public const string RestEndpoint = "https://api.gateio.ws";//https
    public const string TestNetRestEndpoint = "https://fx-api-testnet.gateio.ws";//https
    public const string SpotWebsocketEndpoint = "wss://api.gateio.ws/ws/v4/";
    public const string FuturesUsdtWebsocketEndpoint = "wss://fx-ws.gateio.ws/v4/ws/usdt";
    public const string FuturesBtcWebsocketEndpoint = "wss://fx-ws.gateio.ws/v4/ws/btc";
    public const string TestNetFuturesWebsocketEndpoint = "wss://fx-ws-testnet.gateio.ws/v4/ws/usdt";
    //appsettings
    public const string ApiKey = "ApiKey";
    public const string SecretId = "SecretID";
    public const string UserId = "UserID";
    public const string ConnectionType = "ConnectionType";

    //candle
    public const int CandlesLimit = 100;
    //list of pairs
    public const string FuturesPairsList = "GateIOFutures";
    public const int Zero = 0;
    public const int One = 1;
    public const int Two = 2;

    public const string SymbolType = "SymbolType";


    /// <summary>
    /// The periods of GateIOMapping's period map (that class is left out of the build: it needs the private client's
    /// absent order type), from one minute up to one month.
    /// </summary>
    public static Period[] AllowedPeriods => new[] { Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR4, Period.DAY1, Period.MONTH1 };
}

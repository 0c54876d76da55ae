/*
 * Event type strings that tell user data stream messages apart; the casing varies by event, for
 * example outboundAccountPosition versus RISK_LEVEL_CHANGE's riskLevelChange.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceStreamUpdate
{
    /// <summary>
    /// The constant name and its string differ: ACCOUNT_UPDATE holds outboundAccountPosition, while
    /// FUTURES_ACCOUNT_UPDATE holds the literal ACCOUNT_UPDATE.
    /// </summary>
    public const string ACCOUNT_UPDATE = "outboundAccountPosition";
    public const string BALANCE_UPDATE = "balanceUpdate";
    public const string EXECUTION_REPORT = "executionReport";
    public const string LIST_STATUS = "listStatus";
    public const string FUTURES_ACCOUNT_UPDATE = "ACCOUNT_UPDATE";
    public const string MARGIN_CALL = "MARGIN_CALL";
    public const string ORDER_TRADE_UPDATE = "ORDER_TRADE_UPDATE";
    public const string LISTEN_KEY_EXPIRED = "listenKeyExpired";
    public const string CONDITIONAL_ORDER_TRADE_UPDATE = "CONDITIONAL_ORDER_TRADE_UPDATE";
    public const string ALGO_UPDATE = "ALGO_UPDATE";
    public const string ACCOUNT_CONFIG_UPDATE = "ACCOUNT_CONFIG_UPDATE";
    public const string RISK_LEVEL_CHANGE = "riskLevelChange";
}

/*
 * Order status strings, holding both the CANCELED and CANCELLED spellings as distinct values.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceOrderStatus
{
    public const string NEW = "NEW";
    public const string PARTIALLY_FILLED = "PARTIALLY_FILLED";
    public const string FILLED = "FILLED";
    public const string CANCELED = "CANCELED";
    /// <summary>
    /// The double-L spelling is a separate string, so a check for cancellation has to test both
    /// constants.
    /// </summary>
    public const string CANCELLED = "CANCELLED";
    public const string REPLACED = "REPLACED";
    public const string STOPPED = "STOPPED";
    public const string PENDING_CANCEL = "PENDING_CANCEL";
    public const string REJECTED = "REJECTED";
    public const string EXPIRED = "EXPIRED";
    public const string NEW_INSURANCE = "NEW_INSURANCE";
    public const string NEW_ADL = "NEW_ADL";
    public const string TRIGGERED = "TRIGGERED";
    public const string FINISHED = "FINISHED";
}

/*
 * Withdrawal status codes 0 to 6, held as numeric strings.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceWithdrawStatus
{
    /// <summary>
    /// Compare these against the response text, not against integers.
    /// </summary>
    public const string EMAIL_SENT = "0";
    public const string CANCELLED = "1";
    public const string AWAITING_APPROVAL = "2";
    public const string REJECTED = "3";
    public const string PROCESSING = "4";
    public const string FAILURE = "5";
    public const string COMPLETED = "6";
}

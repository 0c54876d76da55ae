/*
 * Deposit status codes held as numeric strings, so compare them as text, not integers.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceDepositStatus
{
    public const string PENDING = "0";
    public const string SUCCESS = "1";
}

/*
 * Account permission strings SPOT and MARGIN as plain uppercase text.
 */
namespace BinanceAPI.Models.Constants;

public static class BinancePermission
{
    public const string SPOT = "SPOT";
    public const string MARGIN = "MARGIN";
}

/*
 * Response header names that report used request weight over one minute: one general header plus
 * IP and UID variants.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceUsedWeightHeader
{
    public const string GENERAL_1_MINUTE = "x-mbx-used-weight-1m";
    public const string IP_1_MINUTE = "x-sapi-used-ip-weight-1m";
    public const string UID_1_MINUTE = "x-sapi-used-uid-weight-1m";
}

/*
 * API route prefixes as lowercase path segments, such as fapi used by the futures interfaces.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceApiRoute
{
    public const string API = "api";
    public const string SAPI = "sapi";
    public const string FAPI = "fapi";
    public const string DAPI = "dapi";
    public const string PAPI = "papi";
}

/*
 * Time-in-force strings, adding GTX, GTE_GTC and GTD to GTC, IOC and FOK.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceTimeInForce
{
    public const string GTC = "GTC";
    public const string IOC = "IOC";
    public const string FOK = "FOK";
    public const string GTX = "GTX";
    public const string GTE_GTC = "GTE_GTC";
    public const string GTD = "GTD";
}

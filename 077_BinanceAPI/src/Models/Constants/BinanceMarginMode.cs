/*
 * Margin mode display strings that contain spaces and hyphens and must match exactly.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceMarginMode
{
    public const string SINGLE_ASSET = "Single-Asset Mode";
    public const string MULTI_ASSETS = "Multi-Assets Mode";
}

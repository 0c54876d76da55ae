/*
 * Event route tags UM and CM as plain strings.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceEventRoute
{
    public const string UM = "UM";
    public const string CM = "CM";
}

/*
 * Marks a request to toggle trading status; it carries no data beyond its fixed command type.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandToggleTradingStatus : ApplicationCommand
{
    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.ToggleTradingStatus;
        }
    }
}

/*
 * Marks a request to exit the application; it carries no data beyond its fixed ExitApplication
 * command type.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandExitApplication : ApplicationCommand
{
    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.ExitApplication;
        }
    }
}

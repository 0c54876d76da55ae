/*
 * Marks a save-workspace request; it carries no data beyond its fixed SaveWorkspace command type.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSaveWorkspace : ApplicationCommand
{
    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SaveWorkspace;
        }
    }
}

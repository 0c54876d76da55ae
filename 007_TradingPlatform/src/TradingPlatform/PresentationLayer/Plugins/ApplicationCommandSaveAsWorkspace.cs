/*
 * Marks a save-as-workspace request; it carries no data beyond its fixed SaveAsWorkspace command
 * type.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSaveAsWorkspace : ApplicationCommand
{
    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SaveAsWorkspace;
        }
    }
}

/*
 * Pairs a plugin with the plugin named as its parent, both public fields, under the SetParent
 * command type.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSetParent : ApplicationCommand
{
    public IPlugin Plugin;

    public IPlugin Parent;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SetParent;
        }
    }
}

/*
 * Carries a full-screen mode request for Plugin, with the bool Fullscreen as the wanted state;
 * both are public fields.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSetFullScreenMode : ApplicationCommand
{
    public IPlugin Plugin;

    public bool Fullscreen;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SetFullScreenMode;
        }
    }
}

/*
 * Carries a save-as-default request for the one plugin held in Panel. The fixed SaveAsDefault
 * command type identifies it.
 */
namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSaveAsDefault : ApplicationCommand
{
    private Plugin panel;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SaveAsDefault;
        }
    }

    /// <summary>
    /// Plain get/set with no checks, so Panel stays null unless the sender assigns it.
    /// </summary>
    public Plugin Panel
    {
        get
        {
            return panel;
        }
        set
        {
            panel = value;
        }
    }
}

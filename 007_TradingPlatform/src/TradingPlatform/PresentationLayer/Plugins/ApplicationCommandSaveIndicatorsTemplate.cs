/*
 * Carries a request to save an indicators template. It holds the settings group to store and a
 * proposed name, both in plain get/set properties with no checks. Either may therefore be null
 * when read, and the fixed SaveIndicatorsTemplate command type identifies the request.
 */
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSaveIndicatorsTemplate : ApplicationCommand
{
    [CompilerGenerated]
    private SettingItemGroup indicatorsSettings;

    [CompilerGenerated]
    private string proposedName;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SaveIndicatorsTemplate;
        }
    }

    /// <summary>
    /// The setter only assigns, so the group is held by reference and later changes to it show
    /// through.
    /// </summary>
    public SettingItemGroup IndicatorsSettings
    {
        [CompilerGenerated]
        get
        {
            return indicatorsSettings;
        }
        [CompilerGenerated]
        set
        {
            indicatorsSettings = value;
        }
    }

    /// <summary>
    /// No trimming or validation is done, so an empty or null name passes through as given.
    /// </summary>
    public string ProposedName
    {
        [CompilerGenerated]
        get
        {
            return proposedName;
        }
        [CompilerGenerated]
        set
        {
            proposedName = value;
        }
    }
}

/*
 * Carries a save-template request: the panels to include, whether advanced settings go with them,
 * and a proposed name. All three are plain get/set properties with no checks, and the fixed
 * SaveTemplate command type identifies the request.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSaveTemplate : ApplicationCommand
{
    [CompilerGenerated]
    private List<IPlugin> panels;

    [CompilerGenerated]
    private bool withAdvancedSettings;

    [CompilerGenerated]
    private string proposedName;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SaveTemplate;
        }
    }

    /// <summary>
    /// Held by reference, so items the caller adds or removes afterwards show through; null is
    /// accepted.
    /// </summary>
    public List<IPlugin> Panels
    {
        [CompilerGenerated]
        get
        {
            return panels;
        }
        [CompilerGenerated]
        set
        {
            panels = value;
        }
    }

    /// <summary>
    /// A bool property, so it reads false unless the sender sets it.
    /// </summary>
    public bool WithAdvancedSettings
    {
        [CompilerGenerated]
        get
        {
            return withAdvancedSettings;
        }
        [CompilerGenerated]
        set
        {
            withAdvancedSettings = value;
        }
    }

    /// <summary>
    /// No validation is done; null or empty names pass through unchanged.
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

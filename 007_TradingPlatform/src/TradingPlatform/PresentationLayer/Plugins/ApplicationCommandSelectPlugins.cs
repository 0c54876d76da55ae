/*
 * Carries a request to pick plugins. It holds the plugin that started it, a screen point and a
 * callback that receives a list of plugins. The point and the initiator are get/set properties,
 * the callback a public field, and the fixed SelectPlugins command type identifies the request.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.CompilerServices;

namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSelectPlugins : ApplicationCommand
{
    [CompilerGenerated]
    private IPlugin initiator;

    [CompilerGenerated]
    private Point mousePosition;

    /// <summary>
    /// No default, so it stays null unless the sender assigns it.
    /// </summary>
    public Action<List<IPlugin>> SelectedPluginsCallback;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SelectPlugins;
        }
    }

    public IPlugin Initiator
    {
        [CompilerGenerated]
        get
        {
            return initiator;
        }
        [CompilerGenerated]
        set
        {
            initiator = value;
        }
    }

    /// <summary>
    /// Point is a value type, so the stored position is a copy and reads as (0, 0) if never set.
    /// </summary>
    public Point MousePosition
    {
        [CompilerGenerated]
        get
        {
            return mousePosition;
        }
        [CompilerGenerated]
        set
        {
            mousePosition = value;
        }
    }
}

/*
 * Bundles a file-save request into three public fields: a filter string, a file name and a
 * callback that takes a string.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSaveFile : ApplicationCommand
{
    public string Filter;

    public string FileName;

    /// <summary>
    /// Public field with no default, so it stays null unless the sender assigns it.
    /// </summary>
    public Action<string> Callback;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SaveFile;
        }
    }
}

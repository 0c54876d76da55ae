using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Provides a mechanism of renaming for plugin info items.
    /// </summary>
    public interface IPluginInfoBaseRenamable
    {
        /// <summary>
        /// Renames the info item that implements the renamable interface.
        /// </summary>
        void Rename(Action updateAction);
    }
}

using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Supplies data for theme events.
    /// </summary>
    public class ThemesEventArgs : EventArgs
    {
        /// <summary>
        /// Gets the instance of current theme.
        /// </summary>
        public ITheme Theme { get; init; }

        /// <summary>
        /// Gets the instance of previous theme.
        /// </summary>
        public ITheme PreviousTheme { get; init; }
    }
}

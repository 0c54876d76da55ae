using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to active theme and provide container for all themes.
    /// </summary>
    public interface IThemesManager: IDisposable
    {
        /// <summary>
        /// Returns array of the available themes, including hidden themes.
        /// </summary>
        ITheme[] AvailableThemes { get; }

        /// <summary>
        /// Gets or sets the active theme in Mitano.
        /// </summary>
        ITheme SelectedTheme { get; set; }

        /// <summary>
        /// Event invokes when <see cref="ITheme"/> was added. <see cref="ThemesEventArgs.Change"/> is set to <see cref="ThemeChange.Added"/>.
        /// </summary>
        event EventHandler<ThemesEventArgs> ThemeAdded;

        /// <summary>
        /// Event invokes when active <see cref="ITheme"/> was changed. <see cref="ThemesEventArgs.Change"/> is set to <see cref="ThemeChange.SelectedThemeChanged"/>.
        /// </summary>
        event EventHandler<ThemesEventArgs> SelectedThemeChanged;

        /// <summary>
        /// Event invokes when <see cref="ITheme"/> was renamed. <see cref="ThemesEventArgs.Change"/> is set to <see cref="ThemeChange.Renamed"/>.
        /// </summary>
        event EventHandler<ThemesEventArgs> ThemeRenamed;

        /// <summary>
        /// Event invokes when <see cref="ITheme"/> was deleted. <see cref="ThemesEventArgs.Change"/> is set to <see cref="ThemeChange.Deleted"/>.
        /// </summary>
        event EventHandler<ThemesEventArgs> ThemeDeleted;

        /// <summary>
        /// Add new theme with specified parameters.
        /// </summary>
        /// <param name="parameters">Parameters for new theme.</param>
        /// <returns>Returns an instance of the theme that was added. Return NULL when the adding failed.</returns>
        ITheme AddTheme(ThemeParameters parameters);

        /// <summary>
        /// Generate template of theme. You can override template to <see cref="ITheme"/>.
        /// </summary>
        /// <param name="parameters">Parameters work ad template for this method.</param>
        /// <returns> Return theme instance from template.</returns>
        ITheme GetTemporaryTheme(ThemeParameters parameters);

        /// <summary>
        /// Update color settings for theme. Not works if colors does not changed.
        /// </summary>
        /// <param name="theme">Instance of theme.</param>
        /// <param name="parameters">Parameters for update theme.</param>
        void UpdateTheme(ITheme theme, ThemeParameters parameters);

        /// <summary>
        /// Delete theme from storage.
        /// </summary>
        /// <param name="theme">Instance of theme.</param>
        void DeleteTheme(ITheme theme);
    }
}

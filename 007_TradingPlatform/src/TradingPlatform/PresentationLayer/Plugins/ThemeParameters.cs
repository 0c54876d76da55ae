namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Represents a data object that contains basic properties. 
    /// </summary>
    public class ThemeParameters
    {
        /// <summary>
        /// Specifies the theme name.
        /// </summary>
        public string Name { get; init; }

        /// <summary>
        /// Gets the collection of the theme colors with description attributes.
        /// </summary>
        public IThemeColorsContainer ColorsContainer { get; init; }

        /// <summary>
        /// Gets an array of links to the theme files.
        /// </summary>
        public string[] Urls { get; init; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ThemeParameters"/> class.
        /// </summary>
        public ThemeParameters()
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ThemeParameters"/> class.
        /// </summary>
        /// <param name="theme">The theme to take data.</param>
        public ThemeParameters(ITheme theme)
        {
            Name            = theme.Name;
            ColorsContainer = theme.GetColorsContainer();
            Urls            = theme.Urls;
        }
    }
}

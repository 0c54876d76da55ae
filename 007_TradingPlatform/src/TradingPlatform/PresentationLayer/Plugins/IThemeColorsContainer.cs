using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to container of theme colors.
    /// </summary>
    public interface IThemeColorsContainer:ICustomizable
    {
        /// <summary>
        /// Return value for color.
        /// </summary>
        /// <param name="themeColor">Specify color where get.</param>
        /// <returns>Value of color.</returns>
        Color GetColor(ThemeColor themeColor);

        /// <summary>
        /// Set value for theme color.
        /// </summary>
        /// <param name="themeColor">Specyfy setting color.</param>
        /// <param name="color">Color for set.</param>
        void SetColor(ThemeColor themeColor, Color color);
    }
}

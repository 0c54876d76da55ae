/*
 * Grid splitter that presents itself to the platform as a native control and paints its background
 * from the selected application theme. The constructor subscribes to theme changes and applies the
 * current theme at once; Dispose removes the subscription. Bounds, position and screen-point
 * queries always return empty values, and assignments are ignored.
 */
using System;
using System.Drawing;
using System.Windows.Controls;
using System.Windows.Media;
using TradingPlatform.PresentationLayer.Plugins;
using Point = System.Drawing.Point;

namespace WPFCreator
{
    public class NativeSplitterControl : GridSplitter, INativeControl, IBound, IPointToScreen, IThemeChanged, IDisposable
    {
        #region  Constructor

        public NativeSplitterControl()
        {
            // The event subscription keeps the splitter referenced by the theme service until
            // Dispose is called.
            Application.Instance.Themes.SelectedThemeChanged += ThemesOnSelectedThemeChanged;
            UseLayoutRounding = true;
            OnThemeChanged();
        }

        private void ThemesOnSelectedThemeChanged(object sender, ThemesEventArgs e)
        {
            OnThemeChanged();
        }

        #endregion

        public void Dispose()
        {
            Application.Instance.Themes.SelectedThemeChanged -= ThemesOnSelectedThemeChanged;
        }

        #region INativeControl Members

        public INativeLayout? Layout { get; set; }
        public bool FocusedNative => IsFocused;

        #endregion


        #region IBound Members

        public Point Position
        {
            get => Point.Empty;
            set { }
        }

        public Size Size
        {
            get => Size.Empty;
            set { }
        }

        public Rectangle Bounds
        {
            get => Rectangle.Empty;
            set { }
        }

        #endregion

        #region IPointToScreen Members

        public Point PointToScreen(int x, int y)
        {
            return Point.Empty;
        }

        #endregion

        #region IThemeChanged Members

        public void OnThemeChanged()
        {
            var color = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            // Only the red, green and blue channels are copied, so the brush is always opaque
            // whatever the theme colour's alpha.
            Background = new SolidColorBrush(System.Windows.Media.Color.FromRgb(color.R, color.G, color.B));
        }

        #endregion

        #region INativeControl Members

        bool INativeControl.IsEnabled
        {
            get => IsEnabled;
            set => IsEnabled = value;
        }

        #endregion
    }
}

// Pieces the ladder control base (ScalperControlBase) names and the repository lacks (written from its callers).
namespace Additional { }

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    /// <summary>A ladder part that follows the theme (the control base and its renderers).</summary>
    public interface IThemeChangeable
    {
        void OnThemeChanged();
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    using System;
    using System.Drawing;

    /// <summary>A colour chosen in the ladder's settings.</summary>
    public class ColorEventArgs : EventArgs
    {
        public Color Color { get; }

        public ColorEventArgs(Color color) => Color = color;
    }
}

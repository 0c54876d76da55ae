// Chart centre: names the volume-profile and cluster files use for classes the profile's catch-all file
// (Plugins/Renderers/VolumeProfile/_.cs) holds under other names: the scaled font (ScalableFont), the value of a
// level asked for its colours (VolumeValueInfo) and the colours given back (LevelColors).
global using VolumeAnalysisStyleRequest = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeValueInfo;
global using CumulativeManagerData = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeValueInfo;
global using TextBackColorFore = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.LevelColors;
global using CustomColorGetter = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeAnalysisStyle;
global using SpecificForPriceColorGetter = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeAnalysisPriceStyle;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    /// <summary>The colours of a level, asked by its field, value, time and custom-colouring manager.</summary>
    internal delegate LevelColors VolumeAnalysisStyle(VolumeValueInfo request);

    /// <summary>The colours of the level at a price (empty back colour: keep the renderer's).</summary>
    internal delegate LevelColors VolumeAnalysisPriceStyle(double price);

    /// <summary>The content settings' value fonts: a <see cref="ScalableFont"/>.</summary>
    internal class ScalableFontManager : ScalableFont
    {
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance
{
    /// <summary>The imbalance levels' font: a <see cref="Plugins.Renderers.VolumeProfile.ScalableFont"/> asked by the cell size.</summary>
    internal class EnhancedFont : Plugins.Renderers.VolumeProfile.ScalableFont
    {
        internal Font GetFont(int width, int height) => GetScaledFont(width, height);
    }
}

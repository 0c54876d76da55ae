/*
 * Market depth settings for a panel: a level count and ask and bid colours, with separate events
 * for changes to settings, visual settings and visibility.
 */
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    public interface IMarketDepthPanelSettingsSet
    {
        event Action OnMarketDepthSettingsChanged;
        event Action OnMarketDepthVisualSettingsChanged;
        event Action OnMarketDepthVisibilityChanged;

        int Level2LevelsCount { get; }
        Color AskColor { get; }
        Color BidColor { get; }
    }
}

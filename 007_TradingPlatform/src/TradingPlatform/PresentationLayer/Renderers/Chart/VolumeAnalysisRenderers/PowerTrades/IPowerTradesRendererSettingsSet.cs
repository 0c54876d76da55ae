/*
 * Settings for the power trades renderer. It has an enabled flag, a settable view mode with its
 * change event, and settings for each item. It also has the same market depth events, level count
 * and ask/bid colours as IMarketDepthPanelSettingsSet, without inheriting that interface. It is
 * customizable and disposable, so its owner disposes it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    public interface IPowerTradesRendererSettingsSet : ICustomizable, IDisposable
    {
        event Action<PowerTradesViewMode> OnViewModeChanged;
        event Action OnMarketDepthSettingsChanged;
        event Action OnMarketDepthVisualSettingsChanged;
        event Action OnMarketDepthVisibilityChanged;

        bool PowerTradesEnabled { get; }
        PowerTradesViewMode ViewMode { get; set; }
        IList<PowerTradesRendererItemSettings> ItemsSettings { get; }

        int Level2LevelsCount { get; }
        Color AskColor { get; }
        Color BidColor { get; }
    }
}

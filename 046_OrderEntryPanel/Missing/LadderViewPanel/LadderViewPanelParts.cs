// DOM trader panel: what LadderViewPanel names and the repository lacks, written from its calls.
global using MelviRio = TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperAutocenterDirection; // the ladder's centring direction (None/Up/Down)

using System;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;

namespace LadderViewPanelPlugins
{
    /// <summary>The embedded order entry's side (ScalperLikePanelBase.OeAlignment: 0 left, 1 right).</summary>
    internal static class OEAlignment
    {
        public const int Left = 0;
        public const int Right = 1;
    }

    internal static class LadderViewPanelExtensions
    {
        /// <summary>A shown numeric level-1 item (the VWAP tile).</summary>
        public static void AddItem(this Level1BarManager manager, string name, Func<ToolbarRendererLevel1DataItem> updateFunc)
            => manager.AddItem(name, updateFunc, true, Level1BarItemType.Numerical);

        /// <summary>Rolls the panel over to the next contract (not cancelled).</summary>
        public static void Rollover(this Plugin plugin, RolloverParameters parameters) => plugin.Rollover(parameters, CancellationToken.None);
    }
}

/*
 * Declares a scalper hotkey type for market depth whose Action is empty, so firing it has no
 * effect whatever the sender.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace LadderViewPanelPlugins.HotKeys
{
    internal class MarketDepthHotKey : ScalperHotKeyBase
    {
        private const string GENERAL = "General";

        public MarketDepthHotKey(HotkeyInformation hotkeyInfo) : base(hotkeyInfo)
        {}

        public override void Action(object sender)
        {
        }
    }
}

namespace LadderViewPanelPlugins.HotKeys;



/// <summary>
/// Marks the panel that handles the market depth panel's hotkeys (the scalper hotkeys it lists in its Hotkeys); the
/// actions themselves are the scalper hotkey handler's (written from MarketDepthPanel, its one implementer).
/// </summary>
interface IMarketDepthHotKey : IScalperHotKeyBaseHandler
{
}

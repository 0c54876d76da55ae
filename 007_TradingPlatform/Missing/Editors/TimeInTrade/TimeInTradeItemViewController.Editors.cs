using System;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

/// <summary>The names under which the list editor (src/_ SettingItemTimeInTradeViewController) calls the row.</summary>
partial class TimeInTradeItemViewController
{
    /// <summary>Adds a handler of the row's remove button (Clicked).</summary>
    internal void 낿(Action<TimeInTradeItemViewController> handler) => Clicked += handler;

    internal void 낒(Action<TimeInTradeItemViewController> handler) => Clicked -= handler;

    /// <summary>Sets the row's switch without raising its change (SetHiddenSelected).</summary>
    internal void 낿(bool isChecked) => SetHiddenSelected(isChecked);
}

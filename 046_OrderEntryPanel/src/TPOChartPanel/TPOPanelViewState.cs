using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Chart.Interaction.Control;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Model;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.ViewConfig;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TPOChartPanel;

/// <summary>
/// Holds the visibility flags captured by the toggle-view hotkey; HasSavedState tells whether they
/// are in effect.
/// </summary>
internal class TPOPanelViewState : ICustomizable
{
    public bool ShowOE { get; private set; }

    public bool ShowToolBar { get; private set; }

    public bool ShowVABar { get; private set; }

    public bool ShowSideBar { get; private set; }

    public bool HasSavedState { get; private set; }

    /// <summary>
    /// Always marks the state as saved, even if all four flags are false.
    /// </summary>
    internal void Set(bool showOe, bool showToolBar, bool showVABar, bool showSideBar)
    {
        ShowOE = showOe;
        ShowToolBar = showToolBar;
        ShowVABar = showVABar;
        ShowSideBar = showSideBar;
        HasSavedState = true;
    }

    /// <summary>
    /// Clears every flag along with HasSavedState, leaving nothing to restore.
    /// </summary>
    internal void Reset()
    {
        ShowOE = false;
        ShowToolBar = false;
        ShowVABar = false;
        ShowSideBar = false;
        HasSavedState = false;
    }

    /// <summary>
    /// The getter builds a new list on each call, so editing the returned list does not change this
    /// object.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get => new List<SettingItem>
        {
            new SettingItemBoolean(nameof(ShowOE), ShowOE),
            new SettingItemBoolean(nameof(ShowToolBar), ShowToolBar),
            new SettingItemBoolean(nameof(ShowVABar), ShowVABar),
            new SettingItemBoolean(nameof(ShowSideBar), ShowSideBar),
            new SettingItemBoolean(nameof(HasSavedState), HasSavedState)
        };
        // HasSavedState is written by the getter and read back here along with the flags.
        set
        {
            Dictionary<string, SettingItem> settings = new SettingsHolder(value);
            // Missing keys or non-bool values leave the current property unchanged instead of
            // throwing.
            if (settings.TryGetValue(nameof(ShowOE), out var item) && item.Value is bool showOe)
            {
                ShowOE = showOe;
            }
            if (settings.TryGetValue(nameof(ShowToolBar), out item) && item.Value is bool showToolBar)
            {
                ShowToolBar = showToolBar;
            }
            if (settings.TryGetValue(nameof(ShowVABar), out item) && item.Value is bool showVABar)
            {
                ShowVABar = showVABar;
            }
            if (settings.TryGetValue(nameof(ShowSideBar), out item) && item.Value is bool showSideBar)
            {
                ShowSideBar = showSideBar;
            }
            if (settings.TryGetValue(nameof(HasSavedState), out item) && item.Value is bool hasSavedState)
            {
                HasSavedState = hasSavedState;
            }
        }
    }
}

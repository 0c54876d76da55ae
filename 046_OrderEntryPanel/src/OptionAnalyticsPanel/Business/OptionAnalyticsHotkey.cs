/*
 * Toggles one of three view flags on an option analytics panel's mode selector when a key press
 * arrives. Each static factory builds a hotkey that binds Alt plus a function key to a display
 * name and a string id. Action matches that id against the three constants to pick the flag, and
 * each press inverts that flag's current value rather than setting it.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace OptionAnalyticsPanel.Business;

public class OptionAnalyticsHotkey(HotkeyInformation hotkeyInfo) : Hotkey(hotkeyInfo)
{
    private const string OPTION_DESK_HOTKEY = "OPTION_DESK_HOTKEY";
    private const string ANALYZER_HOTKEY = "ANALYZER_HOTKEY";
    private const string VOLATILITY_SMILE_HOTKEY = "VOLATILITY_SMILE_HOTKEY";

    public override void Action(object sender)
    {
        base.Action(sender);

        // The base handling at the top always runs; the toggle happens only when the sender is an
        // OptionAnalyticsPanel with a ModeSelector set.
        if (sender is not OptionAnalyticsPanel panel || panel.ModeSelector is null)
        {
            return;
        }

        if (Information.Id == OPTION_DESK_HOTKEY)
        {
            panel.ModeSelector.IsOptionsDeskVisible = !panel.ModeSelector.IsOptionsDeskVisible;
        }

        if (Information.Id == ANALYZER_HOTKEY)
        {
            panel.ModeSelector.IsAnalyzerVisible = !panel.ModeSelector.IsAnalyzerVisible;
        }

        if (Information.Id == VOLATILITY_SMILE_HOTKEY)
        {
            panel.ModeSelector.IsVolatitilySmileVisible = !panel.ModeSelector.IsVolatitilySmileVisible;
        }
    }

    public static OptionAnalyticsHotkey ShowOptionDeskHotkey()
    {
        return new OptionAnalyticsHotkey(
            new HotkeyInformation(NativeKey.F12, NativeModifierKeys.Alt, loc._("Option desk"), OPTION_DESK_HOTKEY));
    }

    public static OptionAnalyticsHotkey ShowAnalyzerHotkey()
    {
        return new OptionAnalyticsHotkey(
            new HotkeyInformation(NativeKey.F13, NativeModifierKeys.Alt, loc._("Analyzer"), ANALYZER_HOTKEY));
    }

    /// <summary>
    /// Builds the Alt+F14 hotkey with the volatility-smile id, so Action toggles
    /// IsVolatitilySmileVisible.
    /// </summary>
    public static OptionAnalyticsHotkey ShowDeskWithAnalyzerHotkey()
    {
        return new OptionAnalyticsHotkey(
            new HotkeyInformation(NativeKey.F14, NativeModifierKeys.Alt, loc._("Volatility smile"), VOLATILITY_SMILE_HOTKEY));
    }
}

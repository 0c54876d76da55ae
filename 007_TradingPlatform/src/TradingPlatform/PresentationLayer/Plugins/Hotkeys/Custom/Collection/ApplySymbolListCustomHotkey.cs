/*
 * Runs the apply-symbol-list hotkey: when the sender supports symbol lists and the hotkey has a
 * list selected, that list is added to the sender; any other sender, or no selection, does
 * nothing.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class ApplySymbolListCustomHotkey : CustomHotkey
{
    private readonly ApplySymbolListCustomHotkeyInformation _hotkeyInfo;

    public ApplySymbolListCustomHotkey(ApplySymbolListCustomHotkeyInformation hotkeyInfo) : base(hotkeyInfo)
    {
        _hotkeyInfo = hotkeyInfo;
    }

    protected override void InvokeCustomAction(object sender)
    {
        if (sender is not ISymbolListSupportedPlugin portfolioApplySupported)
        {
            return;
        }

        if (_hotkeyInfo.SelectedSymbolList == null)
        {
            return;
        }

        portfolioApplySupported.AddSymbolList(_hotkeyInfo.SelectedSymbolList);
    }
}

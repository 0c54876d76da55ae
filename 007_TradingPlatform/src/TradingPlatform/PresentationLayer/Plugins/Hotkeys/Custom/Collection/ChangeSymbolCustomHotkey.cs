/*
 * Runs the change-symbol hotkey: when the sender exposes a current symbol and the hotkey holds
 * one, the sender's symbol is replaced.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class ChangeSymbolCustomHotkey : CustomHotkey
{
    private readonly ChangeSymbolCustomHotkeyInformation _hotkeyInfo;

    public ChangeSymbolCustomHotkey(ChangeSymbolCustomHotkeyInformation hotkeyInfo) : base(hotkeyInfo)
    {
        _hotkeyInfo = hotkeyInfo;
    }

    protected override void InvokeCustomAction(object sender)
    {
        if (sender is not ICurrentSymbol currentSymbol)
        {
            return;
        }

        if (_hotkeyInfo.Symbol == null)
        {
            return;
        }

        // The symbol is looked up again through Core from its info rather than assigned as stored.
        currentSymbol.CurrentSymbol = Core.Instance.GetSymbol(_hotkeyInfo.Symbol.CreateInfo());
    }
}

/*
 * Runs the open-plugin hotkey by sending an open-plugin command for the selected plugin, passing
 * along the sender's current symbol when the sender has one.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class OpenPluginCustomHotkey : CustomHotkey
{
    private readonly OpenPluginCustomHotkeyInformation _hotkeyInfo;
    private readonly PluginParameters _parameters;

    public OpenPluginCustomHotkey(OpenPluginCustomHotkeyInformation hotkeyInfo, PluginParameters parameters = null) : base(hotkeyInfo)
    {
        _hotkeyInfo = hotkeyInfo;
        _parameters = parameters;
    }

    protected override void InvokeCustomAction(object sender)
    {
        if (_hotkeyInfo.SelectedPlugin == null)
        {
            return;
        }

        // The hotkey's own parameters, when given, are reused and sent; otherwise a new set
        // carrying only the symbol is built.
        PluginParameters parameters = _parameters;
        Symbol symbol = null;

        try
        {
            if (sender is ICurrentSymbol symbolSource)
            {
                symbol = symbolSource.CurrentSymbol;
            }

            if (parameters != null)
            {
                if (parameters.TryGetValue("PlaceOrderRequestParameters", out object value))
                {
                    if (value is PlaceOrderRequestParameters placeOrderRequestParameters)
                    {
                        // This writes into the shared parameter object, replacing its symbol with
                        // the sender's current symbol, or with null when the sender exposes none.
                        placeOrderRequestParameters.Symbol = symbol;
                    }
                }
            }
            else if (symbol != null)
            {
                parameters = new PluginParameters("Symbol", symbol);
            }
        }
        catch (Exception e)
        {
            // Failures while gathering parameters are logged, and the command is still sent.
            Core.Instance.Loggers.Log(e);
        }

        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = _hotkeyInfo.SelectedPlugin.Name,
            Parameters = parameters
        });
    }
}

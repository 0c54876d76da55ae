/*
 * Runs the open-template hotkey: it sends an open-plugin command named after the selected template
 * and passes the template itself under the PluginInfo key; with nothing selected it does nothing.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

public sealed class OpenTemplateCustomHotkey : CustomHotkey
{
    private readonly OpenTemplateCustomHotkeyInformation _hotkeyInfo;

    public OpenTemplateCustomHotkey(OpenTemplateCustomHotkeyInformation hotkeyInfo) : base(hotkeyInfo)
    {
        _hotkeyInfo = hotkeyInfo;
    }

    protected override void InvokeCustomAction(object sender)
    {
        if (_hotkeyInfo.SelectedPlugin == null)
        {
            return;
        }

        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = _hotkeyInfo.SelectedPlugin.Name,
            Parameters = new PluginParameters().Add("PluginInfo", _hotkeyInfo.SelectedPlugin)
        });
    }
}

/*
 * Adds a configured indicator to the plugin that fires the hotkey. The information object supplies
 * the script and its settings, and the sender must implement IIndicatorSupportedPlugin.
 */
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection
{
    public sealed class AddIndicatorCustomHotkey : CustomHotkey
    {
        private readonly AddIndicatorCustomHotkeyInformation _hotkeyInfo;

        public AddIndicatorCustomHotkey(AddIndicatorCustomHotkeyInformation hotkeyInfo)
            : base(hotkeyInfo)
        {
            _hotkeyInfo = hotkeyInfo;
        }

        protected override void InvokeCustomAction(object sender)
        {
            // Nothing happens until an indicator has been chosen for this hotkey.
            if (_hotkeyInfo?.ScriptInfo is null)
            {
                return;
            }

            if (sender is not IIndicatorSupportedPlugin plugin)
            {
                return;
            }

            // The call is started as a task and not awaited, so this method returns before the
            // indicator is added.
            Task.Factory.StartNew(() => plugin.AddIndicator(_hotkeyInfo.ScriptInfo, _hotkeyInfo.Settings));
        }
    }
}

/*
 * Places the hotkey's selected drawing tool, with its stored settings, on the sending plugin when
 * that plugin implements IDrawingToolSupportedPlugin.
 */
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection
{
    public sealed class ApplyDrawingToolCustomHotkey : CustomHotkey
    {
        private readonly ApplyDrawingToolCustomHotkeyInformation _hotkeyInfo;
        public ApplyDrawingToolCustomHotkey(ApplyDrawingToolCustomHotkeyInformation hotkeyInfo) :
            base(hotkeyInfo)
        {
            _hotkeyInfo = hotkeyInfo;
        }

        protected override void InvokeCustomAction(object sender)
        {
            if (sender is not IDrawingToolSupportedPlugin plugin)
            {
                return;
            }

            // SelectedTool is nullable, so a hotkey with no tool chosen is ignored instead of
            // reading Value and throwing.
            if (!_hotkeyInfo.SelectedTool.HasValue)
            {
                return;
            }

            plugin.AddDrawingTool(_hotkeyInfo.SelectedTool.Value, _hotkeyInfo.Settings);
        }
    }
}

/*
 * Switches the sending plugin to the hotkey's stored history aggregation and date range, but only
 * when the sender implements IAggregationSupportedPlugin.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection
{
    public sealed class ApplyAggregationCustomHotkey : CustomHotkey
    {
        private readonly ApplyAggregationCustomHotkeyInformation _hotkeyInfo;

        public ApplyAggregationCustomHotkey(ApplyAggregationCustomHotkeyInformation hotkeyInfo)
            : base(hotkeyInfo)
        {
            _hotkeyInfo = hotkeyInfo;
        }

        protected override void InvokeCustomAction(object sender)
        {
            if (!(sender is IAggregationSupportedPlugin plugin))
            {
                return;
            }

            // A hotkey without an aggregation (the state HasErrors reports) is skipped. Range is
            // passed as stored and can be null, for instance after the key-only constructor.
            if (_hotkeyInfo.Aggregation is not null)
            {
                plugin.SetAggregation(_hotkeyInfo.Aggregation, _hotkeyInfo.Range);
            }
        }
    }
}

/*
 * Resolves an indicator hotkey's stored script key back to one of the indicators registered with
 * Core.Instance.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection
{
    public sealed class AddIndicatorCustomHotkeyInformation : ScriptInfoCustomHotkeyInformation<IndicatorInfo>
    {
        public AddIndicatorCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id)
            : base(key, modifiers, CustomHotkeysType.AddIndicator, name, id)
        {
        }

        /// <summary>
        /// Compares each indicator key's string form, case-sensitively, with the stored key and
        /// returns null when none matches.
        /// </summary>
        protected override IndicatorInfo GetScriptInfoByStringId(string scriptKey)
        {
            return Core.Instance.Indicators.All.FirstOrDefault(x => x.Key.ToString().Equals(scriptKey));
        }
    }
}

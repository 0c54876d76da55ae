/*
 * Extension helpers for a collection of hotkeys. TryExecuteHotkey sends a key event to the first
 * hotkey whose key and modifiers both match. UpdateHotkeys copies key bindings from information
 * objects onto the existing hotkeys that have the same Id.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Strategy;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Trading;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Views;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    public static class HotkeysExtensions
    {
        public static bool TryExecuteHotkey(this IEnumerable<Hotkey> hotkeys, object sender,
            NativeKeyEventArgs args)
        {
            // Auto-repeat events are ignored, so holding a key down fires the hotkey only once.
            if (args.IsRepeated)
                return false;

            // Only the first match runs, so when two hotkeys share a binding, the collection order
            // decides which one fires. A null collection gives no match and returns false.
            var hotkey = hotkeys?.FirstOrDefault(hk =>
                hk.Information.Key == args.Key && hk.Information.Modifiers == args.Modifiers);

            if (hotkey == null)
                return false;

            hotkey.Action(sender);

            return true;
        }

        public static void UpdateHotkeys(this IEnumerable<Hotkey> hotkeys, IEnumerable<HotkeyInformation> hotkeysInformation)
        {
            // ToDictionary throws if two hotkeys share an Id, so Ids must be unique within the
            // collection.
            var dictonaryoFHotkeys = hotkeys.ToDictionary(ss => ss.Information.Id, s => s);

            foreach (var hotkeyInformation in hotkeysInformation)
            {
                // An Id with no matching hotkey is skipped. Only Key and Modifiers are copied, and
                // the name and other fields stay as they are.
                if (dictonaryoFHotkeys.TryGetValue(hotkeyInformation.Id, out var item))
                {
                    item.Information.Key = hotkeyInformation.Key;
                    item.Information.Modifiers = hotkeyInformation.Modifiers;
                }
            }

        }
    }
}

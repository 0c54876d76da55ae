// DOM surface panel: the platform's native hotkey sets by panel key (e.g. "ChartPanel_DOMSurface"), which
// the DOM surface panel takes its hotkeys from. A key nothing registered gives an empty list.
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace ChartPanel
{
    public static class NativeTradingPlatformHotkeys
    {
        private static readonly Dictionary<string, List<Hotkey>> sets = new();

        public static void Register(string key, params Hotkey[] hotkeys)
        {
            lock (sets)
            {
                if (!sets.TryGetValue(key, out var list))
                    sets[key] = list = new List<Hotkey>();
                list.AddRange(hotkeys);
            }
        }

        public static List<Hotkey> GetHotkeys(string key)
        {
            lock (sets)
                return sets.TryGetValue(key, out var list) ? new List<Hotkey>(list) : new List<Hotkey>();
        }
    }
}

/*
 * Saves the chosen order placing strategy as its key text together with that strategy's own
 * settings group, and on load finds the strategy again among all registered strategies.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules.PlaceOrderStrategies;

namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    public partial class OrderEntryPlacingStrategyParameters : ICustomizable
    {
        public OrderPlacingStrategyInfo PlacingStrategyInfo { get; set; }
        public IList<SettingItem> PlacingStrategySettings { get; set; }
        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>()
                    {
                        new SettingItemString(PlacingStrategyNameSettingName, PlacingStrategyInfo.Key.ToString()),
                        new SettingItemGroup(PlacingStrategySettingsSettingName, PlacingStrategySettings),
                    };
            }
            set
            {
                if (value.TryGetValue(PlacingStrategyNameSettingName, out string placingStrategyName))
                {
                    // The match compares Key.ToString() with the stored text, so FirstOrDefault
                    // yields null when no registered strategy has that key, and the getter needs a
                    // non-null PlacingStrategyInfo.
                    PlacingStrategyInfo = Core.Instance.OrderPlacingStrategies.All.FirstOrDefault(p => p.Key.ToString() == placingStrategyName);
                }

                if (value.TryGetValue(PlacingStrategySettingsSettingName, out IList<SettingItem> items))
                {
                    // The list is assigned as given, with no copy made.
                    PlacingStrategySettings = items;
                }
            }
        }
    }
}

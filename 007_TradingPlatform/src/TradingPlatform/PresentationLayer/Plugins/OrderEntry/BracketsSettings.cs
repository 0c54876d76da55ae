/*
 * Serializes stop-loss and take-profit bracket holders to and from a settings tree: the getter
 * nests each holder's own settings in an unnamed group under one named group per side, and the
 * setter turns each child of those groups back into a holder.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    public partial class BracketsSettings : ICustomizable
    {
        public IList<SlTpHolder> StopLossItems { get; set; }
        public IList<SlTpHolder> TakeProfitItems { get; set; }

        public BracketsSettings()
        {
            StopLossItems = new List<SlTpHolder>();
            TakeProfitItems = new List<SlTpHolder>();
        }

        /// <summary>
        /// Chaining to this() first leaves both lists empty, so a side whose group is missing from
        /// the settings still ends up with a non-null list.
        /// </summary>
        public BracketsSettings(IList<SettingItem> settings) : this()
        {
            Settings = settings;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemGroup(StopLossSettingName, StopLossItems.Select(i => (SettingItem)new SettingItemGroup(string.Empty, i.Settings)).ToList()),
                    new SettingItemGroup(TakeProfitSettingName, TakeProfitItems.Select(i => (SettingItem)new SettingItemGroup(string.Empty, i.Settings)).ToList()),
                };
            }
            set
            {
                if (value.TryGetValue(StopLossSettingName, out IList<SettingItem> itemStopLoss))
                {
                    // Each child's Value must be a list of setting items or the cast throws; a
                    // missing group leaves the current list unchanged.
                    StopLossItems = itemStopLoss.Select(i => new SlTpHolder((IList<SettingItem>)i.Value))
                        .ToList();
                }

                if (value.TryGetValue(TakeProfitSettingName, out IList<SettingItem> itemTakeProfit))
                {
                    TakeProfitItems = itemTakeProfit.Select(i => new SlTpHolder((IList<SettingItem>)i.Value))
                        .ToList();
                }
            }
        }
    }
}

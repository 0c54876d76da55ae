/*
 * Persists the brackets mode together with optional single and multiple bracket settings as one
 * settings list, and hands each nested part to BracketsSettings.Settings.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    public partial class OrderEntryBracketsParameters : ICustomizable
    {
        public BracketsMode BracketsMode { get; set; }
        public BracketsSettings SingleBracketsSettings { get; set; }
        public BracketsSettings MultipleBracketsSettings { get; set; }
        public IList<SettingItem> Settings
        {
            get
            {
                // The mode is always written as an integer, and each bracket group is appended
                // only when its object is set, so with only MultipleBracketsSettings set the list
                // holds two items: the mode and the multiple group.
                var list = new List<SettingItem>
                {
                    new SettingItemInteger(BracketsModeSettingName, (int)BracketsMode),
                };
                if (SingleBracketsSettings != null)
                {
                    list.Add(new SettingItemGroup(SingleBracketsSettingName, SingleBracketsSettings.Settings));
                }

                if (MultipleBracketsSettings != null)
                {
                    list.Add(new SettingItemGroup(MultipleBracketsSettingName, MultipleBracketsSettings.Settings));
                }

                return list;
            }
            set
            {
                // A missing mode falls back to Single, while a missing bracket group keeps the
                // existing object rather than clearing it; a present group always yields a freshly
                // built BracketsSettings.
                BracketsMode = value.GetValueOrDefault(BracketsMode.Single, BracketsModeSettingName);

                if (value.TryGetValue(SingleBracketsSettingName, out IList<SettingItem> singleBracketsSettings))
                {
                    SingleBracketsSettings = new BracketsSettings(singleBracketsSettings);
                }

                if (value.TryGetValue(MultipleBracketsSettingName, out IList<SettingItem> multipleBracketsSettings))
                {
                    MultipleBracketsSettings = new BracketsSettings(multipleBracketsSettings);
                }
            }
        }
    }
}

/*
 * Groups a list of per-content settings with one general settings object and exposes them as one
 * tree of settings items. The getter builds a named group and separator for each content entry,
 * then one for the general entry. The setter looks those same names up again in an incoming list
 * and passes each group's items back to its entry. Theme changes are forwarded to every entry, and
 * the other properties are plain state for rendering code elsewhere.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;

    public class VolumeProfileFootprint : ICustomizable, IThemeChanged
    {
        public readonly List<VolumeProfileContentSettings> ContentSettings;
        public readonly VolumeProfileContentSettings GeneralContentSettings;

        /// <summary>
        /// True when any content entry or the general entry is enabled. Append only yields a
        /// sequence and leaves the list unchanged. With an empty list, the result depends on the
        /// general entry alone.
        /// </summary>
        public bool Enable => ContentSettings.Append(GeneralContentSettings).Any(x => x.Enabled);
        internal CustomColorGetter GetCustomColor { get; set; }
        internal SpecificForPriceColorGetter GetSpecificForPriceColor { get; set; }

        public Rectangle Rectangle { get; set; }

        internal int AdditionalCellWidth { get; set; }
        public bool AllowGeneralContentSettings { get; set; }
        internal float? WidthCentralArea { get; set; }
        internal VolumeProfileCentralAreaInfo CentralAreaInfo { get; set; }

        public VolumeProfileFootprint()
        {
            this.ContentSettings = new List<VolumeProfileContentSettings>();
            // The general entry never shows a value of its own and allows no value settings, but
            // it does allow a custom coloring manager.
            this.GeneralContentSettings = new VolumeProfileContentSettings(0)
            {
                AllowValueSettings = false,
                ShowValue = false,
                AllowCustomColoringManager = true
            };

            this.AdditionalCellWidth = 0;
            this.AllowGeneralContentSettings = true;
        }

        /// <summary>
        /// Runs the parameterless constructor first, so the general entry exists before the given
        /// entries are added in order.
        /// </summary>
        public VolumeProfileFootprint(params VolumeProfileContentSettings[] contentSettings) : this()
        {
            foreach (var x in contentSettings)
                this.ContentSettings.Add(x);
        }

        /// <summary>
        /// Does not chain to the parameterless constructor, so its field setup is repeated here.
        /// The only difference is the coloring manager passed to the general entry.
        /// </summary>
        internal VolumeProfileFootprint(bool withColoringManager)
        {
            this.ContentSettings = new List<VolumeProfileContentSettings>();
            VolumeProfileCustomColoringManager coloringManager = withColoringManager ? new VolumeProfileCustomColoringManager() : null;
            this.GeneralContentSettings = new VolumeProfileContentSettings(0, coloringManager)
            {
                AllowValueSettings = false,
                ShowValue = false,
                AllowCustomColoringManager = true
            };

            this.AdditionalCellWidth = 0;
            this.AllowGeneralContentSettings = true;
        }

        public IList<SettingItem> Settings
        {
            // Separator numbering starts at 1. For example, two content entries get separators 1
            // and 2, and the general entry gets 3.
            get => this.GetSettings(1);
            set
            {
                bool firstChanged = false;
                bool secondChanged = false;
                bool thirdChanged = false;
                // The flags are only threaded through to each entry's ApplySettings, and this
                // setter discards whatever they end up holding.
                this.ApplySettings(value, ref firstChanged, ref secondChanged, ref thirdChanged);
            }
        }

        internal IList<SettingItem> GetSettings(int separatorGroupIndex)
        {
            List<SettingItem> result = new List<SettingItem>();
            for (int i = 0; i < ContentSettings.Count; i++)
            {
                var contentItems = ContentSettings[i].Settings;
                // The group name uses the entry's Index, while the separator name below uses its
                // list position plus one. ApplySettings relies on the Index-based name to find the
                // group again.
                SettingItemGroup contentGroup = new SettingItemGroup(String.Concat(PluginStrings.ContentSettingsPrefix(), ContentSettings[i].Index), contentItems, 0);
                SettingItemSeparatorGroup contentSeparator = new SettingItemSeparatorGroup(String.Concat(PluginStrings.ContentSettingsSeparatorPrefix(), i + 1), separatorGroupIndex++);
                foreach (var item in contentItems)
                    item.SeparatorGroup = contentSeparator;

                result.Add(contentGroup);
            }

            // When this is false, the general group is left out of the output and also ignored by
            // ApplySettings, which keeps the two methods symmetric.
            if (this.AllowGeneralContentSettings)
            {
                SettingItemSeparatorGroup generalSeparator = new SettingItemSeparatorGroup(PluginStrings.GeneralSeparatorName(), separatorGroupIndex++);
                var generalItems = this.GeneralContentSettings.Settings;
                SettingItemGroup generalGroup = new SettingItemGroup(PluginStrings.GeneralContentSettingsName(), generalItems, 0);
                result.Add(generalGroup);
                foreach (var item in generalItems)
                    item.SeparatorGroup = generalSeparator;
            }

            return result;
        }

        internal void ApplySettings(IList<SettingItem> settings, ref bool b, ref bool c, ref bool d)
        {
            var list = settings;
            SettingsHolder holder = new SettingsHolder(list);
            // The general group is applied before any content group. A missing name, or an item
            // that is not a SettingItemGroup, is skipped without error.
            if (this.AllowGeneralContentSettings && holder.TryGetValue(PluginStrings.GeneralContentSettingsName(), out var generalContentSettings))
                if (generalContentSettings is SettingItemGroup generalContentSettingsSettingItemGroup)
                    this.GeneralContentSettings.ApplySettings((IList<SettingItem>)generalContentSettingsSettingItemGroup.Value, ref b, ref c, ref d);

            foreach (var contentSetting in this.ContentSettings)
            {
                // Each entry is matched by the same prefix plus Index name that GetSettings
                // produced. Entries with no matching group keep their current values.
                if (holder.TryGetValue(String.Concat(PluginStrings.ContentSettingsPrefix(), contentSetting.Index), out var contentSettings))
                    if (contentSettings is SettingItemGroup contentSettingsSettingItemGroup)
                        contentSetting.ApplySettings((IList<SettingItem>)contentSettingsSettingItemGroup.Value, ref b, ref c, ref d);
            }
        }

        public void OnThemeChanged()
        {
            foreach (var x in this.ContentSettings)
                x.OnThemeChanged();
            this.GeneralContentSettings.OnThemeChanged();
        }
    }
}

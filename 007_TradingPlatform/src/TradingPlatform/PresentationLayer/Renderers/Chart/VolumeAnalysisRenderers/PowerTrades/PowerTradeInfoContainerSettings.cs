/*
 * Holds six on/off options and a font for the power trade info container, with every option on by
 * default. The Settings getter builds a fresh list of boolean setting items. Each item is named
 * and captioned from a DisplayPowerTradeInfoContainerPropertyNames key. The Settings setter reads
 * back only the keys it finds in the list it is given. Enabled reports whether any option is on.
 * GetSettingsAndApplySeparatorGroup tags a fresh list with a separator group so it can sit inside
 * a larger settings list.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    /// <summary>
    /// Power trade info container settings class.
    /// </summary>
    public class PowerTradeInfoContainerSettings : ICustomizable
    {
        /// <summary>
        /// The six flag properties have private setters, so outside code changes them only through
        /// the Settings setter.
        /// </summary>
        bool showVolume;
        public bool ShowVolume
        {
            get {
                return showVolume;
            }
            private set {
                showVolume = value;
            }
        }

        bool showBuyVolume;
        public bool ShowBuyVolume
        {
            get {
                return showBuyVolume;
            }
            private set {
                showBuyVolume = value;
            }
        }

        bool showSellVolume;
        public bool ShowSellVolume
        {
            get {
                return showSellVolume;
            }
            private set {
                showSellVolume = value;
            }
        }

        bool showDeltaPercent;
        public bool ShowDeltaPercent
        {
            get {
                return showDeltaPercent;
            }
            private set {
                showDeltaPercent = value;
            }
        }

        bool showBasisRatioPercent;
        public bool ShowBasisRatioPercent
        {
            get {
                return showBasisRatioPercent;
            }
            private set {
                showBasisRatioPercent = value;
            }
        }

        bool showLevel2RatioPercent;
        public bool ShowLevel2RatioPercent
        {
            get {
                return showLevel2RatioPercent;
            }
            private set {
                showLevel2RatioPercent = value;
            }
        }

        /// <summary>
        /// Indicates whether at least one option related to power trades info container is enabled.
        /// </summary>
        public bool Enabled => ShowVolume || ShowBuyVolume || ShowSellVolume || ShowDeltaPercent || ShowBasisRatioPercent || ShowLevel2RatioPercent;

        /// <summary>
        /// Font has no entry in Settings, and in this class only the constructor assigns it.
        /// </summary>
        Font font;
        /// <summary>
        /// Indicates font, used for power trade info container text.
        /// </summary>
        public Font Font
        {
            get {
                return font;
            }
            private set {
                font = value;
            }
        }

        /// <summary>
        /// The default constructor.
        /// </summary>
        public PowerTradeInfoContainerSettings()
        {
            // With every flag true, Enabled is true for a new instance until a setting turns all
            // six off.
            ShowVolume = true;
            ShowBuyVolume = true;
            ShowSellVolume = true;
            ShowDeltaPercent = true;
            ShowBasisRatioPercent = true;
            ShowLevel2RatioPercent = true;
            Font = Fonts.UbuntuRegular12;
        }

        /// <summary>
        /// Gets setting items.
        /// </summary>
        public IList<SettingItem> Settings
        {
            // Each read builds new items from the current flag values. Changing the returned items
            // does not affect this object until the list is assigned back through the setter.
            get => new List<SettingItem>
            {
                new SettingItemBoolean(DisplayPowerTradeInfoContainerPropertyNames.ShowVolume, ShowVolume)
                {
                    // The same key serves as the item's name and as its localization lookup, so
                    // renaming a key changes both matching and the caption.
                    Text = loc._(DisplayPowerTradeInfoContainerPropertyNames.ShowVolume)
                },
                new SettingItemBoolean(DisplayPowerTradeInfoContainerPropertyNames.ShowBuyVolume, ShowBuyVolume)
                {
                    Text = loc._(DisplayPowerTradeInfoContainerPropertyNames.ShowBuyVolume)
                },
                new SettingItemBoolean(DisplayPowerTradeInfoContainerPropertyNames.ShowSellVolume, ShowSellVolume)
                {
                    Text = loc._(DisplayPowerTradeInfoContainerPropertyNames.ShowSellVolume)
                },
                new SettingItemBoolean(DisplayPowerTradeInfoContainerPropertyNames.ShowDeltaPercent, ShowDeltaPercent)
                {
                    Text = loc._(DisplayPowerTradeInfoContainerPropertyNames.ShowDeltaPercent)
                },
                new SettingItemBoolean(DisplayPowerTradeInfoContainerPropertyNames.ShowBasisRatioPercent, ShowBasisRatioPercent)
                {
                    Text = loc._(DisplayPowerTradeInfoContainerPropertyNames.ShowBasisRatioPercent)
                },
                new SettingItemBoolean(DisplayPowerTradeInfoContainerPropertyNames.ShowLevel2RatioPercent, ShowLevel2RatioPercent)
                {
                    Text = loc._(DisplayPowerTradeInfoContainerPropertyNames.ShowLevel2RatioPercent)
                }
            };

            set
            {
                // The incoming list is wrapped so each flag can be looked up by its item name.
                var settingsHolder = new SettingsHolder(value);

                // A key missing from the list leaves its flag unchanged. For example, a list
                // holding only ShowVolume = false turns off volume alone, and Enabled stays true.
                // The unboxing cast throws InvalidCastException if the value is not a bool, or
                // NullReferenceException if it is null.
                if (settingsHolder.TryGetValue(DisplayPowerTradeInfoContainerPropertyNames.ShowVolume, out var settingItem))
                    ShowVolume = (bool)settingItem.Value;

                if (settingsHolder.TryGetValue(DisplayPowerTradeInfoContainerPropertyNames.ShowBuyVolume, out settingItem))
                    ShowBuyVolume = (bool)settingItem.Value;

                if (settingsHolder.TryGetValue(DisplayPowerTradeInfoContainerPropertyNames.ShowSellVolume, out settingItem))
                    ShowSellVolume = (bool)settingItem.Value;

                if (settingsHolder.TryGetValue(DisplayPowerTradeInfoContainerPropertyNames.ShowDeltaPercent, out settingItem))
                    ShowDeltaPercent = (bool)settingItem.Value;

                if (settingsHolder.TryGetValue(DisplayPowerTradeInfoContainerPropertyNames.ShowBasisRatioPercent, out settingItem))
                    ShowBasisRatioPercent = (bool)settingItem.Value;

                if (settingsHolder.TryGetValue(DisplayPowerTradeInfoContainerPropertyNames.ShowLevel2RatioPercent, out settingItem))
                    ShowLevel2RatioPercent = (bool)settingItem.Value;
            }
        }

        /// <summary>
        /// Gets settings and sets separator group to them.
        /// </summary>
        /// <param name="separatorGroup">A separator group instance.</param>
        /// <returns>Setting items.</returns>
        public IList<SettingItem> GetSettingsAndApplySeparatorGroup(SettingItemSeparatorGroup separatorGroup)
        {
            // Settings returns a new list on each read, so setting the group here changes only
            // this copy.
            var result = Settings;
            foreach (var item in result)
                item.SeparatorGroup = separatorGroup;

            // The caller gets the tagged items back. Any edits to them take effect only when they
            // are assigned to the Settings property.
            return result;
        }
    }
}

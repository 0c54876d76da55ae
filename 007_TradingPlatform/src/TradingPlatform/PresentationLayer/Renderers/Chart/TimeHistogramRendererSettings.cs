/*
 * Holds a time histogram renderer's settings: the analyzed field, the delta display mode, height,
 * font, and the coloring and maximum value helpers it owns. Changing Field pushes the new field
 * into both helpers and raises FieldChanged. The Settings getter builds the editable list and
 * wires visibility relations so options show only for fields they fit. The setter reads values
 * back by name, hands the same list to both helpers and raises AlertsSettingsChanged when the
 * coloring manager reports it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.MaxValue;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
    using static TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils.VolumeProfileUtils;

    public class TimeHistogramRendererSettings : ICustomizable
    {
        private VolumeAnalysisField _field;

        public VolumeAnalysisField Field
        {
            get => _field;
            set
            {
                // Assigning the current field again does nothing, so neither helper is touched and
                // FieldChanged is not raised.
                if (_field == value)
                    return;

                _field = value;

                // The constructor creates both helpers before its first Field assignment, so these
                // checks pass once construction has set them.
                if (ColoringManager != null)
                    ColoringManager.DataSource = value;

                if (MaxValueProvider != null)
                    MaxValueProvider.DataSources = new VolumeAnalysisField[] { value };

                FieldChanged?.Invoke();
            }
        }

        private int _heightPercent;

        public int HeightPercent
        {
            get => _heightPercent;
            set { _heightPercent = value; }
        }

        private Font _font;

        public Font Font
        {
            get => _font;
            set { _font = value; }
        }

        internal ColoringManager ColoringManager { get; }

        internal MaxValueProvider MaxValueProvider { get; }

        private TimeHistogramRendererDeltaVisualMode _deltaVisualMode;

        public TimeHistogramRendererDeltaVisualMode DeltaVisualMode
        {
            get => _deltaVisualMode;
            // Only the Settings setter changes the mode.
            private set { _deltaVisualMode = value; }
        }

        /// <summary>
        /// Occurs when specific setting related to 'FIELD' setting is changed;
        /// </summary>
        public event Action FieldChanged;

        /// <summary>
        /// Occurs when alerts setting are changed;
        /// </summary>
        public event Action AlertsSettingsChanged;

        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> result = new List<SettingItem>();

                // This list uses the default volume type and leaves out cumulative delta, open
                // interest and min/max deltas. GetLocalizedSettings swaps in a list for a real
                // volume type.
                var fieldValues = VolumeProfileUtils.GetLocalizedVAFieldTypes(default(SymbolVolumeType), includeCumulativeDelta: false, includeOpenInterest: false, includeBuySellVolume: true, includeMinAndMaxDeltas: false);

                // These two fields are removed from the delta group for the delta mode option and
                // the delta relation. On their own, they decide when the coloring manager's total
                // setting is shown.
                var hideFields = new List<VolumeAnalysisField> { VolumeAnalysisField.Delta, VolumeAnalysisField.CumulativeDelta };

                var volumeFields = VolumeProfileUtils.GetLocalizedItems(VolumeProfileUtils.VolumeGroup, default(SymbolVolumeType));
                var tradeFields = VolumeProfileUtils.GetLocalizedItems(VolumeProfileUtils.TradeGroup, default(SymbolVolumeType));
                var negativeDeltaFields = VolumeProfileUtils.GetLocalizedItems(hideFields, default(SymbolVolumeType));
                var allWithoutNoneDelta = VolumeProfileUtils.GetLocalizedItems(VolumeProfileUtils.DeltaGroup.Except(hideFields).ToList(), default(SymbolVolumeType));

                result.Add(new SettingItemSelectorLocalized(nameof(Field), new SelectItem(nameof(Field), (int)Field), fieldValues, 0)
                {
                    Text = loc._("Field"),
                });

                // The delta visual mode selector is visible only while Field is a delta group
                // field other than Delta and CumulativeDelta.
                result.Add(new SettingItemSelectorLocalized(nameof(DeltaVisualMode), new SelectItem(nameof(DeltaVisualMode), (int)DeltaVisualMode), new List<SelectItem>
                {
                        new SelectItem(loc._(TimeHistogramRendererDeltaVisualMode.Mirror.GetDescription()), (int)TimeHistogramRendererDeltaVisualMode.Mirror),
                        new SelectItem(loc._(TimeHistogramRendererDeltaVisualMode.Standard.GetDescription()), (int)TimeHistogramRendererDeltaVisualMode.Standard),
                }, 0)
                {
                    Text = loc._("Delta visual mode"),
                    Relation = new SettingItemRelationVisibility(nameof(Field), allWithoutNoneDelta.ToArray()),
                });

                result.AddRange(MaxValueProvider.Settings);

                result.Add(new SettingItemFont(nameof(Font), Font, 10) { Text = loc._("Font") });

                // In order, the four relations go to the volume, delta, trade and total-delta
                // coloring settings. Null is passed for the remaining relation and for the
                // separator group.
                var coloringManagerSettings = ColoringManager.GetTypedSettings(
                        new SettingItemRelationVisibility(nameof(Field), volumeFields.ToArray()),
                        new SettingItemRelationVisibility(nameof(Field), allWithoutNoneDelta.ToArray()),
                        new SettingItemRelationVisibility(nameof(Field), tradeFields.ToArray()),
                        new SettingItemRelationVisibility(nameof(Field), negativeDeltaFields.ToArray()),
                        null,
                        null
                    );

                result.AddRange(coloringManagerSettings);

                return result;
            }
            set
            {
                // Values are looked up by name, so a list without an entry leaves that property
                // unchanged.
                var settingsDict = new SettingsHolder(value);

                if (settingsDict.TryGetValue(nameof(Field), out var setting))
                {
                    // Field is applied first, so both helpers already hold the new field and
                    // FieldChanged has fired before the coloring and maximum value settings from
                    // the same list are applied.
                    Field = setting.GetValue<VolumeAnalysisField>();
                }

                if (settingsDict.TryGetValue(nameof(DeltaVisualMode), out setting))
                {
                    DeltaVisualMode = setting.GetValue<TimeHistogramRendererDeltaVisualMode>();
                }

                if (settingsDict.TryGetValue(nameof(Font), out setting))
                {
                    Font = setting.GetValue<Font>();
                }

                // The coloring manager reports whether alert-related settings changed. Only then
                // is AlertsSettingsChanged raised, after the maximum value provider has also taken
                // its settings.
                ColoringManager.UpdateSettings(value, out bool shouldUpdateAlerts);
                MaxValueProvider.Settings = value;

                if (shouldUpdateAlerts)
                    AlertsSettingsChanged?.Invoke();
            }
        }

        public IList<SettingItem> GetLocalizedSettings(SymbolVolumeType volumeType, bool includeOI = false)
        {
            // Each call builds a fresh list with a new Field selector, so replacing its items
            // affects only the returned list. Unlike the getter's list, these items include
            // cumulative delta and, when asked, open interest.
            var settings = this.Settings;

            if (settings.GetItemByName(nameof(Field)) is SettingItemSelectorLocalized setting)
                setting.Items = VolumeProfileUtils.GetLocalizedVAFieldTypes(volumeType, includeCumulativeDelta: true, includeOI, includeBuySellVolume: true, includeMinAndMaxDeltas: false);

            return settings;
        }

        public TimeHistogramRendererSettings()
        {
            // Both helpers must exist before Field is assigned, since the Field setter forwards
            // the value to them.
            ColoringManager = new ColoringManager();
            MaxValueProvider = new MaxValueProvider();
            this.HeightPercent = 30;
            this.Field = VolumeAnalysisField.Volume;
            this.Font = new Font("Arial", 7);
        }
    }
}

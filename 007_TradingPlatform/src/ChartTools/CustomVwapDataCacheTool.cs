/*
 * Configures a chart drawing that shows a custom VWAP from either an anchored start or a time
 * interval. The tool owns a VwapRendererSettings object and a VwapDataCache. It merges the
 * settings' items into its own Settings and ContextSettings lists and sends incoming values back
 * to both itself and VWAPSettings. User edits of the mode or range, and required-settings changes
 * reported by VWAPSettings, reach subscribers through OnRequiredSettingsChanged, and every
 * Settings write ends in SettingsChanged. Dispose detaches from VWAPSettings and disposes both
 * owned objects.
 */
using TradingPlatform.BusinessLayer;

namespace ChartTools {
    internal partial class CustomVwapDataCacheTool : TradingPlatform.PresentationLayer.Renderers.Chart.DataCacheTool
    {
        /// <summary>
        /// Owned renderer settings, created in the constructor and disposed in Dispose; its items
        /// are spliced into both settings lists.
        /// </summary>
        private TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder.VwapRendererSettings vwapSettings;

        /// <summary>
        /// Owned cache, created in the constructor and released in Dispose.
        /// </summary>
        private 난.VwapDataCache vwapDataCache;
        /// <summary>
        /// Backing field for Mode; write through the property so that the RightRange reset for
        /// Anchored runs.
        /// </summary>
        private TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode mode;
        /// <summary>
        /// Start and end of the VWAP range, edited through the left and right date-time items in
        /// Settings.
        /// </summary>
        private System.DateTime leftRangeValue;
        private System.DateTime rightRangeValue;

        /// <inheritdoc />
        public override TradingPlatform.BusinessLayer.Chart.DrawingType Type => TradingPlatform.BusinessLayer.Chart.DrawingType.CustomVWAP;

        /// <summary>
        /// Raised for two causes: a user-originated change of mode or range in the Settings setter,
        /// or VWAPSettings raising its own OnRequiredSettingsChanged.
        /// </summary>
        internal event System.Action? OnRequiredSettingsChanged;

        internal TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder.VwapRendererSettings VWAPSettings { get => vwapSettings; private set => vwapSettings = value; }

        internal 난.VwapDataCache VwapDataCache { get => vwapDataCache; private set => vwapDataCache = value; }

        /// <inheritdoc />
        public override int MaxPointsCount => 1;

        /// <inheritdoc />
        public override int MinPointsCount => 1;

        /// <summary>
        /// Assigning Anchored resets RightRange to the current UTC time from the platform clock,
        /// even when Mode was already Anchored; assigning TimeInterval leaves RightRange untouched.
        /// </summary>
        public TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode Mode
        {
            get => mode;
            set
            {
                mode = value;

                if (value == TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode.Anchored)
                    RightRange = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
            }
        }

        public bool IsAnchored => Mode == TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode.Anchored;

        public System.DateTime LeftRange { get => leftRangeValue; set => leftRangeValue = value; }

        public System.DateTime RightRange { get => rightRangeValue; set => rightRangeValue = value; }

        /// <inheritdoc />
        public override bool SupportGlobalAvailability => false;

        /// <summary>
        /// Mode is set first, so RightRange starts at the current UTC time. The VWAP and deviation
        /// forward extensions are switched off, Width is copied from the VWAP line style, and the
        /// tool's Pen is handed to VWAPSettings before the change event is subscribed.
        /// </summary>
        public CustomVwapDataCacheTool()
        {
            Mode = TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode.Anchored;
            VWAPSettings = new TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder.VwapRendererSettings
            {
                ShowVwapForwardExtension = false,
                ShowDeviationsForwardExtensions = false
            };
            VwapDataCache = new 난.VwapDataCache();

            Width = VWAPSettings.VwapLineStyle.Width;
            VWAPSettings.낒넄낽 = Pen;

            // Forwards VWAPSettings' own required-settings notifications to this tool's
            // subscribers; the handler is removed again in Dispose.
            VWAPSettings.OnRequiredSettingsChanged += RaiseRequiredSettingsChanged;
            InitPoints(2);
        }

        /// <inheritdoc />
        public override System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> ContextSettings
        {
            get
            {
                // Base context items come first; the item fetched into width is removed when
                // present, and then all of VWAPSettings' context items are appended.
                System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> baseSettings = base.ContextSettings;

                TradingPlatform.BusinessLayer.SettingItem width = baseSettings.GetItemByName(g.qf.낭넆());
                if (width != null)
                {
                    baseSettings.Remove(width);
                }

                baseSettings.AddRange(VWAPSettings.ContextSettings);

                return baseSettings;
            }
            set
            {
                // The same list goes to both the base and VWAPSettings, and then SettingsChanged
                // notifies listeners.
                base.ContextSettings = value;
                VWAPSettings.ContextSettings = value;
                SettingsChanged();
            }
        }

        /// <inheritdoc />
        public override System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            get
            {
                // The list is built in a fixed order: base items; four single items copied from
                // VWAPSettings.Settings when found; the result of VWAPSettings.납(); the mode
                // selector; the left and right range pickers; and then the results of 냂() and 낤().
                // Lookups that find nothing are skipped, so no null is added.
                System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> baseSettings = base.Settings;

                TradingPlatform.BusinessLayer.SettingItem paletteSettingItem = VWAPSettings.Settings.GetItemByName(g.qf.낭냐());
                if (paletteSettingItem != null)
                {
                    baseSettings.Add(paletteSettingItem);
                }

                TradingPlatform.BusinessLayer.SettingItem settingItem = VWAPSettings.Settings.GetItemByName(g.qf.낤냅());
                if (settingItem != null)
                {
                    baseSettings.Add(settingItem);
                }

                TradingPlatform.BusinessLayer.SettingItem widthSettingItem = VWAPSettings.Settings.GetItemByName(g.qf.낤낞());
                if (widthSettingItem != null)
                {
                    baseSettings.Add(widthSettingItem);
                }

                TradingPlatform.BusinessLayer.SettingItem extendSettingItem = VWAPSettings.Settings.GetItemByName(g.qf.낤낮());
                if (extendSettingItem != null)
                {
                    baseSettings.Add(extendSettingItem);
                }

                // The base item fetched into widthSetting stays in the list but is hidden from the
                // user.
                TradingPlatform.BusinessLayer.SettingItem widthSetting = baseSettings.GetItemByName(g.qf.낭넆());
                if (widthSetting != null)
                {
                    widthSetting.VisibilityMode = TradingPlatform.BusinessLayer.VisibilityMode.Never;
                }

                baseSettings.AddRange(VWAPSettings.납());

                // This lookup runs over the combined list after the 납() items are appended, so it
                // can hide an item from either source.
                TradingPlatform.BusinessLayer.SettingItem volumeProfileSettingItem = baseSettings.GetItemByName(g.qf.낣낯());
                if (volumeProfileSettingItem != null)
                {
                    volumeProfileSettingItem.VisibilityMode = TradingPlatform.BusinessLayer.VisibilityMode.Never;
                }

                // The selector is built from the current Mode: its selected item carries only the
                // integer value, and the two options map to Anchored and TimeInterval.
                baseSettings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized(g.qf.낙냉(), new TradingPlatform.BusinessLayer.SelectItem("", (int)Mode), new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SelectItem>
                {
                    new TradingPlatform.BusinessLayer.SelectItem(g.qf.낙냰(), (int)TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode.Anchored),
                    new TradingPlatform.BusinessLayer.SelectItem(g.qf.넌낺(), (int)TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode.TimeInterval)
                }, 50)
                {
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.낤널())
                });

                // The setter applies this value only when it differs from LeftRange.
                baseSettings.Add(new TradingPlatform.BusinessLayer.SettingItemDateTime(g.qf.낙냨(), LeftRange, 50)
                {
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.낙냺()),
                    ValueChangingBehavior = TradingPlatform.BusinessLayer.SettingItemValueChangingBehavior.InvokeAnyway,
                    Format = TradingPlatform.BusinessLayer.DatePickerFormat.DateTimeLong
                });

                // The end picker is visible only while the mode selector holds TimeInterval; in
                // Anchored mode, the Mode setter drives RightRange.
                baseSettings.Add(new TradingPlatform.BusinessLayer.SettingItemDateTime(g.qf.낙낳(), RightRange, 50)
                {
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.낙냈()),
                    Format = TradingPlatform.BusinessLayer.DatePickerFormat.DateTimeLong,
                    ValueChangingBehavior = TradingPlatform.BusinessLayer.SettingItemValueChangingBehavior.InvokeAnyway,
                    Relation = new TradingPlatform.BusinessLayer.SettingItemRelationVisibility(g.qf.낙냉(), new object[] { new TradingPlatform.BusinessLayer.SelectItem(g.qf.냐(), (int)TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode.TimeInterval) })
                });

                baseSettings.AddRange(VWAPSettings.냂());
                baseSettings.AddRange(VWAPSettings.낤());

                return baseSettings;
            }
            set
            {
                // Records whether a user-originated change to mode or range should raise
                // OnRequiredSettingsChanged once at the end.
                bool redrawRequired = false;

                TradingPlatform.BusinessLayer.SettingsHolder settingsHolder = new(value);

                // A true boolean under this key forces Anchored before the selector is read, so a
                // selector value in the same list can still override it. Because Anchored resets
                // RightRange to now, this step must run before the right range is applied.
                if (settingsHolder.TryGetValue(g.qf.낙낛(), out TradingPlatform.BusinessLayer.SettingItem priceSourceSetting)
                    && priceSourceSetting.Value is bool anchoredToTime
                    && anchoredToTime)
                {
                    Mode = TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode.Anchored;
                }

                // Mode is replaced only when the selected value differs. A programmatic change
                // updates Mode silently, while a user change also requests a redraw. For example,
                // if the user switches from Anchored to TimeInterval, Mode becomes TimeInterval
                // and redrawRequired becomes true.
                if (settingsHolder.TryGetValue(g.qf.낙냉(), out TradingPlatform.BusinessLayer.SettingItem anchorTypeSetting)
                    && anchorTypeSetting.Value is TradingPlatform.BusinessLayer.SelectItem anchorType
                    && (TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode)anchorType.Value != Mode)
                {
                    if (anchorTypeSetting.ValueChangingReason == TradingPlatform.BusinessLayer.SettingItemValueChangingReason.UserChange)
                    {
                        redrawRequired = true;
                    }

                    Mode = (TradingPlatform.PresentationLayer.Renderers.Chart.CustomVWAPMode)anchorType.Value;
                }

                if (settingsHolder.TryGetValue(g.qf.낙냨(), out TradingPlatform.BusinessLayer.SettingItem leftRangeSetting)
                    && leftRangeSetting.Value is System.DateTime leftRange
                    && leftRange != LeftRange)
                {
                    LeftRange = leftRange;

                    if (leftRangeSetting.ValueChangingReason == TradingPlatform.BusinessLayer.SettingItemValueChangingReason.UserChange)
                    {
                        redrawRequired = true;
                    }
                }

                // This runs after Mode is applied, so an explicit end time in the list wins over
                // the current time written when Mode became Anchored.
                if (settingsHolder.TryGetValue(g.qf.낙낳(), out TradingPlatform.BusinessLayer.SettingItem rightRangeSetting)
                    && rightRangeSetting.Value is System.DateTime rightRange
                    && rightRange != RightRange)
                {
                    RightRange = rightRange;

                    if (rightRangeSetting.ValueChangingReason == TradingPlatform.BusinessLayer.SettingItemValueChangingReason.UserChange)
                    {
                        redrawRequired = true;
                    }
                }

                // The full list is handed to the base and to VWAPSettings only after the tool's
                // own fields are updated.
                base.Settings = value;
                VWAPSettings.Settings = value;

                // SupportGlobalAvailability is false, so a Global availability arriving with the
                // settings is turned back into Local.
                if (Availability == TradingPlatform.BusinessLayer.Chart.DrawingAvailability.Global)
                {
                    Availability = TradingPlatform.BusinessLayer.Chart.DrawingAvailability.Local;
                }

                // Raised only after the base, VWAPSettings and the range fields are all updated,
                // so handlers see the new values.
                if (redrawRequired)
                {
                    RaiseRequiredSettingsChanged();
                }

                SettingsChanged();
            }
        }

        /// <inheritdoc />
        public override System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> DefaultSetting
        {
            get
            {
                // Copies the base defaults keyed by name and drops the left and right range items,
                // so the defaults returned here never carry specific range timestamps.
                System.Collections.Generic.Dictionary<string, TradingPlatform.BusinessLayer.SettingItem> defaultSetting = new TradingPlatform.BusinessLayer.SettingsHolder(base.DefaultSetting);
                defaultSetting.Remove(g.qf.낙냨());
                defaultSetting.Remove(g.qf.낙낳());

                return [.. defaultSetting.Values];
            }
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // Unsubscribes first so that VWAPSettings no longer calls back into this tool while it
            // is being disposed.
            VWAPSettings.OnRequiredSettingsChanged -= RaiseRequiredSettingsChanged;
            VWAPSettings?.Dispose();
            VwapDataCache?.Dispose();
        }

        private void RaiseRequiredSettingsChanged()
        {
            // Copies the delegate to a local so that a subscriber leaving between the null check
            // and the call cannot cause a null invocation; with no subscribers, nothing happens.
            System.Action? handler = this.OnRequiredSettingsChanged;
            if (handler == null)
            {
                return;
            }
            TradingPlatform.BusinessLayer.DelegateExtensions.InvokeSafely(handler);
        }
    }
}

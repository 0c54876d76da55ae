/*
 * Holds the shared settings for volume analysis renderers: a lot filter, a custom price step, a
 * delta calculation type, a cumulative delta reset mode and a tick-data flag. The Settings getter
 * builds editable setting items from the current values. Its setter reads back whichever items it
 * finds by name and assigns them through the property setters. Each of those setters raises
 * ReloadRequired, so applying a list fires the event once per matching item. CurrentSymbol should
 * be assigned first, because it decides how the lot filter is adjusted and what increment the
 * editor uses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class VolumeAnalysisRenderersGeneralSettings : ICustomizable
    {
        private double lotFilter;
        public double FilteredValue
        {
            get
            {
                // The raw stored value is never changed here; only the returned copy is adjusted.
                // For example, with MinLot 1 a stored 0.7 becomes 0 before the rounding to
                // LotStep.
                var lot = lotFilter;
                // Without a symbol the stored value is returned as is.
                if (CurrentSymbol != null)
                {
                    if (lot < CurrentSymbol.MinLot)
                        lot = 0;

                    lot = CoreMath.RoundToIncrement(lot, CurrentSymbol.LotStep);
                }

                return lot;
            }
            private set
            {
                // Stores the value exactly as given; the symbol-based adjustment happens only on
                // read.
                lotFilter = value;
                NotifyReloadRequired();
            }
        }

        private DeltaCalculationTypeWithDefault deltaCalculationType = DeltaCalculationTypeWithDefault.Default;
        public DeltaCalculationTypeWithDefault DeltaCalculationType
        {
            get => deltaCalculationType;
            private set
            {
                deltaCalculationType = value;
                NotifyReloadRequired();
            }
        }

        private CumulativeDeltaReset cumulativeDeltaReset = CumulativeDeltaReset.AllData;
        public CumulativeDeltaReset CumulativeDeltaReset
        {
            get => cumulativeDeltaReset;
            private set
            {
                cumulativeDeltaReset = value;
                NotifyReloadRequired();
            }
        }

        /// <summary>
        /// Defaults to 1, matching the Minimum of its setting item.
        /// </summary>
        private int customStep = 1;
        public int CustomStep
        {
            get => customStep;
            set
            {
                customStep = value;
                NotifyReloadRequired();
            }
        }

        private bool isUsingTicksData;
        /// <summary>
        /// Only changed when the incoming list carries an item named UseTicks.
        /// </summary>
        public bool ForceUsingTicksData
        {
            get => isUsingTicksData;
            private set
            {
                isUsingTicksData = value;
                NotifyReloadRequired();
            }
        }

        public event Action ReloadRequired;
        internal Symbol CurrentSymbol { get; set; }

        public IList<SettingItem> Settings
        {
            get
            {
                // The editor steps by the lot step when the application shows quantities in lots
                // for this symbol type, otherwise by the notional value step, and by 1 when no
                // symbol is set.
                double increment = 1;
                if (CurrentSymbol != null)
                    increment = Plugins.Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType) ? CurrentSymbol.LotStep : CurrentSymbol.NotionalValueStep;

                var items = new List<SettingItem>
                {
                    new SettingItemDouble(Strings.LotFilter, FilteredValue, 10)
                    {
                        Text = Strings.LotFilterName.Localize(),
                        Increment = increment,
                        DecimalPlaces = CoreMath.GetValuePrecision((decimal)increment),
                        Minimum = 0,
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Restart,
                    },
                    new SettingItemInteger(Strings.CustomStep, CustomStep, 20)
                    {
                        Text = Strings.CustomStepUserName.Localize(),
                        Increment = 1,
                        Minimum = 1,
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Restart,
                    },
                    new SettingItemSelectorLocalized(Strings.DeltaCalculationType, new SelectItem(Strings.BySymbolType, (int)deltaCalculationType), VolumeProfileUtils.GetLocalizedDeltaCalculationType(CurrentSymbol), 30)
                    {
                        // The selected item carries the current delta type as an int, which the
                        // setter later unboxes back into the enum.
                        Text = Strings.DeltaCalculationTypeWithUnderline.Localize(),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.Restart,
                    },
                };

                // Creates one option per CumulativeDeltaReset value, labelled by its localized
                // description.
                var resetData = ((CumulativeDeltaReset[])Enum.GetValues(typeof(CumulativeDeltaReset)))
                    .Select(a => new SelectItem(a.GetDescription().Localize(), a)).ToList();
                // Picks the option equal to the current reset mode; if none matches, selectItem is
                // null.
                var selectItem = resetData.FirstOrDefault(a => a.Value.CompareTo(CumulativeDeltaReset) == 0);
                items.Add(new SettingItemSelectorLocalized(Strings.ResetData, selectItem, resetData, 40)
                {
                    Text = Strings.ResetData.Localize(),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.Restart
                });

                return items;
            }

            set
            {
                // Each item is applied only when it exists under that name with the expected type,
                // so a partial list leaves the other settings unchanged.
                if (value.GetItemByName(Strings.LotFilter) is SettingItemDouble lotFilter)
                    FilteredValue = (double)lotFilter.Value;

                if (value.GetItemByName(Strings.CustomStep) is SettingItemInteger customStep)
                    CustomStep = (int)customStep.Value;

                if (value.GetItemByName(Strings.UseTicks) is SettingItemBoolean forceUsingTicks)
                    ForceUsingTicksData = (bool)forceUsingTicks.Value;

                if (value.GetItemByName(Strings.DeltaCalculationType) is SettingItemSelectorLocalized deltaCalculationType)
                    DeltaCalculationType = (DeltaCalculationTypeWithDefault)(int)((SelectItem)deltaCalculationType.Value).Value;

                if (value.GetItemByName(Strings.ResetData) is SettingItemSelectorLocalized cumulativeDeltaReset)
                    CumulativeDeltaReset = cumulativeDeltaReset.GetValue<CumulativeDeltaReset>();
            }
        }

        private void NotifyReloadRequired()
        {
            // The null-conditional call lets this run with no subscribers attached.
            ReloadRequired?.InvokeSafely();
        }
    }
}

/*
 * Holds the market replay settings for one symbol: quote generation parameters for DOM, last and
 * mark data, plus clearing parameters, each filled with defaults in the constructor. The Settings
 * getter turns these into setting items added after the base list, gives each block its own
 * separator group, and shows each clearing field only for its clearing type. The setter passes the
 * same list to the base first, then sends each item by name to the matching parameter object. The
 * names used in the getter and the setter must therefore stay identical.
 */
using EmulatorBasedHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace SimulationEnvironmentControls.Models
{
    public sealed partial class SymboltemMarketReplay : SymbolItem, IValidtaeParametrs
    {
        #region Properties

        /// <summary>
        /// These four objects must not be null when Settings is read or written, because both
        /// accessors use them without checks.
        /// </summary>
        public QuoteGenerationParametersDom DomQuoteGenerationParameters { get; set; }
        public QuoteGenerationParameters LastQuoteGenerationParameters { get; set; }
        public QuoteGenerationParameters MarkQuoteGenerationParameters { get; set; }
        public ClearingParameters ClearingParameters { get; set; }

        #endregion

        #region Lifecycle

        public SymboltemMarketReplay()
        {
            // DOM quotes default to last-trade history with one-minute bars, two-price modelling,
            // a spacing of one tick and automatic direction.
            DomQuoteGenerationParameters = new QuoteGenerationParametersDom()
            {
                HistoryType = HistoryPlayerSourceType.Last,
                Period = Period.MIN1,
                ModellingSchema = ModellingSchema.TwoPrices,
                TickSizeStep = 1,
                EveryPriceInsideBarDirection = EveryPriceInsideBarDirection.Auto
            };
            // Last-trade generation follows the general settings by default, while mark generation
            // below starts disabled.
            LastQuoteGenerationParameters = new QuoteGenerationParameters()
            {
                EnableGeneration = QuoteGenerationParametersGenerationType.UsingGeneralSettings,
                Period = Period.MIN1,
                ModellingSchema = ModellingSchema.TwoPrices,
                TickSizeStep = 1,
                EveryPriceInsideBarDirection = EveryPriceInsideBarDirection.Auto,
                SettingGroup = Strings.Last
            };
            MarkQuoteGenerationParameters = new QuoteGenerationParameters()
            {
                EnableGeneration = QuoteGenerationParametersGenerationType.Disabled,
                Period = Period.MIN1,
                ModellingSchema = ModellingSchema.TwoPrices,
                TickSizeStep = 1,
                EveryPriceInsideBarDirection = EveryPriceInsideBarDirection.Auto,
                SettingGroup = Strings.Mark
            };
            // The clearing type is not set here, so it keeps whatever default ClearingParameters
            // gives it until the Settings setter assigns one.
            ClearingParameters = new ClearingParameters()
            {
                GenerateAdditionalQuotesForClearing = true,
                SwapCalculationSettings = new FeeCalculationSettings(),
                DeliveryDays = 2
            };
        }

        #endregion

        #region Methods

        public override IList<SettingItem> Settings
        {
            get
            {
                // Items are added to the list returned by the base class, so the base entries come
                // first.
                var settings = base.Settings;

                #region DOM quote parameters

                // The items of each parameter block get a separator group whose sort value (10, 20
                // or 30) sets the order of the blocks. The last and mark blocks share a caption
                // but keep separate sort values.
                var domQuotesGenerationParametersSettings = DomQuoteGenerationParameters.Settings;
                var domQuotesGenerationParametersSettingsSeparator = new SettingItemSeparatorGroup(Strings.DOM, 10);
                foreach (var item in domQuotesGenerationParametersSettings)
                {
                    item.SeparatorGroup = domQuotesGenerationParametersSettingsSeparator;
                }
                // The group's name is the key the setter matches when it sends the nested list
                // back.
                settings.Add(new SettingItemGroup(Strings.DomQuoteGenerationParameters, domQuotesGenerationParametersSettings));

                #endregion

                #region Last DOM quote parameters

                var lastQuotesGenerationParametersSettings = LastQuoteGenerationParameters.Settings;
                var lastQuotesGenerationParametersSeparator = new SettingItemSeparatorGroup(Strings.DOM2, 20);
                foreach (var item in lastQuotesGenerationParametersSettings)
                {
                    item.SeparatorGroup = lastQuotesGenerationParametersSeparator;
                }
                settings.Add(new SettingItemGroup(Strings.LastQuoteGenerationParameters, lastQuotesGenerationParametersSettings));

                #endregion

                #region Mark DOM quote parameters

                var markQuotesGenerationParametersSettings = MarkQuoteGenerationParameters.Settings;
                var markQuotesGenerationParametersSeparator = new SettingItemSeparatorGroup(Strings.DOM2, 30);
                foreach (var item in markQuotesGenerationParametersSettings)
                {
                    item.SeparatorGroup = markQuotesGenerationParametersSeparator;
                }
                settings.Add(new SettingItemGroup(Strings.MarkQuoteGenerationParameters, markQuotesGenerationParametersSettings));

                #endregion

                #region Clearing parameters

                // The sort value 1000 places the clearing block after the three quote generation
                // blocks.
                var swapSeparator = new SettingItemSeparatorGroup(Strings.Clearing, 1000);

                // The setter casts these integer values straight to ClearingType, so they must
                // match that enum's numeric values.
                var clearingTypes = new List<SelectItem>()
                {
                    new SelectItem(loc._(Strings.None, null, Strings.LocalizationScope), 0),

                    new SelectItem(loc._(Strings.CMEClearing, null, Strings.LocalizationScope), 1),
                    new SelectItem(loc._(Strings.NYMEXClearing, null, Strings.LocalizationScope), 2),
                    new SelectItem(loc._(Strings.COMEXClearing, null, Strings.LocalizationScope), 3),
                };

                // The selected item is the one whose value equals ClearingParameters.ClearingType.
                // If none matches, FirstOrDefault gives null.
                var clearingTypeSelector = new SettingItemSelectorLocalized(Strings.ClearingType, clearingTypes.FirstOrDefault(GetClearingType), clearingTypes, 0)
                {
                    SortIndex = 110,
                    Text = loc._(Strings.ClearingParametersCaption, null, Strings.LocalizationScope),
                    SeparatorGroup = swapSeparator
                };

                settings.Add(clearingTypeSelector);

                // This setting is visible only while the clearing type with value 1 is selected.
                settings.Add(new SettingItemBoolean(Strings.GenerateAdditionalQuotesForClearing, ClearingParameters.GenerateAdditionalQuotesForClearing, 0)
                {
                    SortIndex = 120,
                    Text = loc._(Strings.GenerateAdditionalQuotesForClearingCaption, null, Strings.LocalizationScope),
                    Relation = new SettingItemRelationVisibility(Strings.ClearingType, new[] { clearingTypes.First(item => (int)item.Value == 1) }),
                    SeparatorGroup = swapSeparator
                });

                // The fee and measurement settings share this one relation, so both are visible
                // only for value 2.
                var swapRelation = new SettingItemRelationVisibility(Strings.ClearingType, new[] { clearingTypes.First(item => (int)item.Value == 2) });

                // When there is no symbol or quoting currency, the increment and the decimal
                // places both fall back to 2.
                settings.Add(new SettingItemDouble(Strings.Fee, ClearingParameters.SwapCalculationSettings.FeeValue, 0)
                {
                    Text = loc._(Strings.FeeValue, null, Strings.LocalizationScope),
                    Increment = Symbol?.QuotingCurrency?.MinimumChange ?? 2,
                    SortIndex = 130,
                    DecimalPlaces = Symbol?.QuotingCurrency?.Precision ?? 2,
                    Relation = swapRelation,
                    SeparatorGroup = swapSeparator
                });

                // The setter casts values 0 to 3 to FeeMeasurement, and GetClearingMeasurement
                // compares them against the stored measurement.
                var measurements = new SelectItem[]
                {
                    new SelectItem(loc._(Strings.None, null, Strings.LocalizationScope), 0),
                    new SelectItem(loc._(Strings.PerContract, null, Strings.LocalizationScope), 1),
                    new SelectItem(loc._(Strings.Fees100kQuote, null, Strings.LocalizationScope), 2),
                    new SelectItem(loc._(Strings.Points, null, Strings.LocalizationScope), 3)
                };

                settings.Add(new SettingItemSelectorLocalized(Strings.Measurement, measurements.FirstOrDefault(GetClearingMeasurement), new List<SelectItem>(measurements), 0)
                {
                    Text = loc._(Strings.Measurement, null, Strings.LocalizationScope),
                    SortIndex = 140,
                    Relation = swapRelation,
                    SeparatorGroup = swapSeparator
                });

                // Delivery days apply only to value 3 and are limited to 1 through 100.
                settings.Add(new SettingItemInteger(Strings.DeliveryDays, ClearingParameters.DeliveryDays, 0)
                {
                    Text = loc._(Strings.DeliveryDaysCaption, null, Strings.LocalizationScope),
                    Minimum = 1,
                    Maximum = 100,
                    SortIndex = 150,
                    Relation = new SettingItemRelationVisibility(Strings.ClearingType, new[] { clearingTypes.First(item => (int)item.Value == 3) }),
                    SeparatorGroup = swapSeparator
                });
                #endregion


                return settings;
            }
            set
            {
                // The base class gets the whole list first. Names that no case below matches are
                // ignored here.
                base.Settings = value;
                foreach (var item in value)
                {
                    switch (item.Name)
                    {
                        case Strings.DomQuoteGenerationParameters:
                            // The as cast gives null when the item's value is not a setting list,
                            // and that null is passed on.
                            DomQuoteGenerationParameters.Settings = item.Value as IList<SettingItem>;
                            break;
                        case Strings.LastQuoteGenerationParameters:
                            LastQuoteGenerationParameters.Settings = item.Value as IList<SettingItem>;
                            break;
                        case Strings.MarkQuoteGenerationParameters:
                            MarkQuoteGenerationParameters.Settings = item.Value as IList<SettingItem>;
                            break;

                        case Strings.ClearingType:
                            // The selector's value is unboxed to int and then converted to the
                            // enum.
                            ClearingParameters.ClearingType = (ClearingType)(int)((SelectItem)item.Value).Value;
                            break;
                        case Strings.GenerateAdditionalQuotesForClearing:
                            ClearingParameters.GenerateAdditionalQuotesForClearing = (bool)item.Value;
                            break;
                        case Strings.Fee:
                            // Unboxing casts like this one need the stored object to be exactly a
                            // boxed double. Any other boxed type throws InvalidCastException.
                            ClearingParameters.SwapCalculationSettings.FeeValue = (double)item.Value;
                            break;
                        case Strings.Measurement:
                            ClearingParameters.SwapCalculationSettings.Measurement = (FeeMeasurement)(int)((SelectItem)item.Value).Value;
                            break;
                        case Strings.DeliveryDays:
                            ClearingParameters.DeliveryDays = (int)item.Value;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Maps each player source type to the history type of the same name. Any other value
        /// throws an Exception.
        /// </summary>
        static HistoryType GetHistoryType(HistoryPlayerSourceType type)
        {
            return type switch
            {
                HistoryPlayerSourceType.Bid => HistoryType.Bid,
                HistoryPlayerSourceType.Ask => HistoryType.Ask,
                HistoryPlayerSourceType.Midpoint => HistoryType.Midpoint,
                HistoryPlayerSourceType.Last => HistoryType.Last,
                HistoryPlayerSourceType.Mark => HistoryType.Mark,
                HistoryPlayerSourceType.BidAsk => HistoryType.BidAsk,
                _ => throw new Exception(Strings.UnknownHistoryType),
            };
        }

        /// <summary>
        /// Predicate for FirstOrDefault in the getter: it picks the option that matches the stored
        /// clearing type.
        /// </summary>
        private bool GetClearingType(SelectItem value)
        {
            return (ClearingType)value.Value == ClearingParameters.ClearingType;
        }

        /// <summary>
        /// Does the same for the fee measurement selector.
        /// </summary>
        private bool GetClearingMeasurement(SelectItem value)
        {
            return (FeeMeasurement)value.Value == ClearingParameters.SwapCalculationSettings.Measurement;
        }

        #endregion
    }
}

/*
 * Builds the settings items for one group of quote generation parameters and reads the user's
 * edits back into the same properties. The Settings getter creates a new list on every call. It
 * holds a generation-mode selector, a period, a modelling schema, the inside-bar direction, a tick
 * size step and, outside one group, two trade-aggregation items. Each item's name is SettingGroup
 * followed by a fixed key, and visibility relations tie items to one another. The setter finds
 * items by those same names, so SettingGroup must be set and unchanged between reading and writing
 * Settings. The private predicates pick each selector's current value, and the two callbacks
 * decide visibility.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using SharedResources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.UserSettings;

namespace SimulationEnvironmentControls.Models
{
    /// <summary>
    /// Adds the generation mode and the name prefix to the base quote parameters; the base type
    /// holds Period, ModellingSchema, TickSizeStep and the aggregation values used here.
    /// </summary>
    public sealed class QuoteGenerationParameters : QuoteGenerationParametersBase
    {
        /// <summary>
        /// Selects which of the three modes the generation selector starts on; the Settings setter
        /// writes it back.
        /// </summary>
        public QuoteGenerationParametersGenerationType EnableGeneration { get; set; }
        /// <summary>
        /// Prefix for every setting name, so items of several groups can sit side by side without
        /// clashing; it is also compared with Local.EmulationActive to decide whether the
        /// aggregation items appear.
        /// </summary>
        public string SettingGroup { get; set; }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();
                // Order matters: index 2 is the Custom mode, and the relations below refer to it
                // as qgenerationModes[2].
                var qgenerationModes = new SelectItem[]
                {
                    new SelectItem(loc._(Local.Disabled, locService: loc.LocalizationService), QuoteGenerationParametersGenerationType.Disabled),
                    new SelectItem(loc._(Local.UsingGeneralSettings, locService: loc.LocalizationService), QuoteGenerationParametersGenerationType.UsingGeneralSettings),
                    new SelectItem(loc._(Local.CustomSettings, locService: loc.LocalizationService), QuoteGenerationParametersGenerationType.Custom),
                };
                // Starts on the item matching EnableGeneration and falls back to the first item,
                // Disabled, when none matches.
                settings.Add(new SettingItemSelectorLocalized(
                        SettingGroup + Local.EnableGeneration,
                        qgenerationModes.FirstOrDefault(QuoteGenerationParametersGenerationTypeParent) ?? qgenerationModes.FirstOrDefault(),
                        new List<SelectItem>(qgenerationModes))
                {
                    Text = loc._(SettingGroup + Local.enableTickGenerationQuoteGenerationControl, locService: loc.LocalizationService),
                    SortIndex = 0,
                });
                // The period is shown only while the generation selector holds the Custom item.
                settings.Add(new SettingItemPeriod(
                        SettingGroup + Local.Period,
                        Period)
                {
                    Text = loc._(Local.Period, null, loc.LocalizationService),
                    SortIndex = 20,
                    Relation = new SettingItemRelationVisibility(
                        SettingGroup + Local.EnableGeneration, new object[] { qgenerationModes[2]}),
                });
                // Values are stored as ints, with the first entry written as a literal 0;
                // ModellingSchemaParent and the setter cast them back to ModellingSchema.
                var qModellingSchems = new SelectItem[]
                {
                    new SelectItem(loc._(Local.OpenClose, locService: loc.LocalizationService), 0),
                    new SelectItem(loc._(Local.CloseOpen, locService: loc.LocalizationService), (int)ModellingSchema.CloseOpen),
                    new SelectItem(loc._(Local.OneMinute, locService: loc.LocalizationService), (int)ModellingSchema.OneMinute),
                    new SelectItem(loc._(Local.EveryPrice, locService: loc.LocalizationService), (int)ModellingSchema.EveryPrice),
                };
                // The null value lists make both parents trigger ItemParent on any change, and
                // that callback decides visibility instead of a fixed value match.
                settings.Add(new SettingItemSelectorLocalized(
                        SettingGroup + Local.quotesGenerationMode,
                        qModellingSchems.FirstOrDefault(ModellingSchemaParent),
                        new List<SelectItem>(qModellingSchems))
                {
                    SortIndex = 30,
                    Text = loc._(Local.Type, null, loc.LocalizationService),
                    Relation = new SettingItemRelation(
                        new Dictionary<string, IEnumerable<object>>()
                        {
                            { SettingGroup + Local.EnableGeneration, null },
                            { SettingGroup + Local.Period, null},
                        },
                        ItemParent)
                });

                // One relation instance is shared by the inside-bar direction and tick size step
                // items, so both show and hide together through ItemParentSchema.
                var columns = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>>()
                    {
                            { SettingGroup + Local.EnableGeneration, null },
                            { SettingGroup + Local.Period, null },
                            { SettingGroup + Local.quotesGenerationMode, null },
                    },
                    ItemParentSchema);


                // Values 0, 1 and 2 are cast to EveryPriceInsideBarDirection by the predicate and
                // the setter.
                var everyPriceDirections = new List<SelectItem>
                {
                    new SelectItem(loc._(Local.UpDown, locService: loc.LocalizationService), 0),
                    new SelectItem(loc._(Local.DownUp, locService: loc.LocalizationService), 1),
                    new SelectItem(loc._(Local.Random, locService: loc.LocalizationService), 2),
                };
                settings.Add(
                    new SettingItemSelectorLocalized(SettingGroup + Local.EveryPriceInsideBarDirection,
                        everyPriceDirections.FirstOrDefault(QuoteGenerationParametersEveryPriceInsideBarDirectionParent),
                        everyPriceDirections)
                    {
                        Text = loc._(Local.InsideCandleFill, null, loc.LocalizationService),
                        SortIndex = 40,
                        Relation = columns,
                    });

                settings.Add(
                    new SettingItemInteger(SettingGroup + Local.TickSizeStep, TickSizeStep)
                    {
                        SortIndex = 50,
                        Text = loc._(Local.TickSizeStep, null, loc.LocalizationService),
                        Relation = columns,
                    });


                // The aggregation items are left out for the EmulationActive group, so there the
                // setter finds no such items and keeps the current aggregation values.
                if(SettingGroup != Local.EmulationActive)
                {
                    settings.Add(
                        new SettingItemBoolean(SettingGroup + Local.AggregateTrades, AggregateTrades)
                        {
                            SortIndex = 60,
                            Text = loc._(Local.AggregateTrades, null, loc.LocalizationService),
                            Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                                {
                                    { SettingGroup + Local.EnableGeneration, new object[] {qgenerationModes[2]}},
                                    { SettingGroup + Local.Period, new object[] {Period.TICK1}}
                                })
                            {
                                // All requires both conditions at once: Custom mode and a TICK1
                                // period; Custom with MIN1, for example, keeps the item hidden.
                                MultipleRelationCondition = MultipleRelationCondition.All
                            }
                        });

                    // The TimeSpan is shown as whole milliseconds, so 250 ms appears as 250 and
                    // any fraction of a millisecond is dropped by the int cast.
                    settings.Add(
                        new SettingItemInteger(SettingGroup + Local.AggregateTradesTime, (int)AggregateTradesTime.TotalMilliseconds)
                        {
                            SortIndex = 70,
                            Text = loc._(Local.AggregateTradesTime, null, loc.LocalizationService),
                            Minimum = 1,
                            Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                                {
                                    { SettingGroup + Local.EnableGeneration, new object[] {qgenerationModes[2]}},
                                    { SettingGroup + Local.Period, new object[] {Period.TICK1}},
                                    { SettingGroup + Local.AggregateTrades, new object[] { true} }
                                })
                            {
                                // Adds a third condition to the two above, so the time is shown
                                // only while AggregateTrades is also checked.
                                MultipleRelationCondition = MultipleRelationCondition.All
                            }
                        });
                }

                return settings;
            }
            // Each item is optional: a missing item, or one of another type, leaves its property
            // unchanged.
            set
            {
                var selector = value.GetItemByName(SettingGroup + Local.EnableGeneration) as SettingItemSelectorLocalized;
                if (selector != null)
                {
                    // The selector's value is the SelectItem, whose own Value carries the enum.
                    EnableGeneration = (QuoteGenerationParametersGenerationType)((SelectItem)selector.Value).Value;
                }
                var qschema = value.GetItemByName(SettingGroup + Local.quotesGenerationMode) as SettingItemSelectorLocalized;
                if (qschema != null)
                {
                    // Reverses the int storage used when the schema items were built.
                    ModellingSchema = (ModellingSchema)((SelectItem)qschema.Value).Value;
                }
                var periodSchema = value.GetItemByName(SettingGroup + Local.Period) as SettingItemPeriod;
                if (periodSchema != null)
                {
                    // The period item's value is cast straight to Period.
                    Period = (Period)periodSchema.Value;
                }


                var insideCandleSelector = value.GetItemByName(SettingGroup + Local.EveryPriceInsideBarDirection) as SettingItemSelectorLocalized;
                if (insideCandleSelector != null)
                {
                    EveryPriceInsideBarDirection = (EveryPriceInsideBarDirection)((SelectItem)insideCandleSelector.Value).Value;
                }

                var tickSizeStepSetting = value.GetItemByName(SettingGroup + Local.TickSizeStep) as SettingItemInteger;
                if (tickSizeStepSetting != null)
                {
                    // The integer item's value is cast directly to int.
                    TickSizeStep = (int)tickSizeStepSetting.Value;
                }
                var aggregateTradesSetting = value.GetItemByName(SettingGroup + Local.AggregateTrades) as SettingItemBoolean;
                if (aggregateTradesSetting != null)
                {
                    // The checkbox value is taken as a bool.
                    AggregateTrades = (bool)aggregateTradesSetting.Value;
                }
                
                var aggregateTradesTimeSetting = value.GetItemByName(SettingGroup + Local.AggregateTradesTime) as
                    SettingItemInteger;
                if (aggregateTradesTimeSetting != null)
                {
                    // Turns the millisecond count back into a TimeSpan, e.g. 250 becomes 0.25
                    // seconds.
                    AggregateTradesTime = TimeSpan.FromMilliseconds((int)aggregateTradesTimeSetting.Value);
                }
            }
        }

        /// <summary>
        /// Leaves EnableGeneration at its default and SettingGroup null; SettingGroup must be
        /// assigned before Settings is used.
        /// </summary>
        public QuoteGenerationParameters()
        {
        }

        /// <summary>
        /// Copies both added fields after the base copies its shared values.
        /// </summary>
        public QuoteGenerationParameters(QuoteGenerationParameters parameters) : base(parameters)
        {
            EnableGeneration = parameters.EnableGeneration;
            SettingGroup = parameters.SettingGroup;
        }

        /// <summary>
        /// Forces the mode to UsingGeneralSettings and leaves SettingGroup null, so the caller must
        /// set it.
        /// </summary>
        public QuoteGenerationParameters(QuoteGenerationParametersDom parameters) : base(parameters)
        {
            EnableGeneration = QuoteGenerationParametersGenerationType.UsingGeneralSettings;
        }

        /// <summary>
        /// Matches the select item whose value equals the current EnableGeneration; used to choose
        /// the selector's initial item.
        /// </summary>
        private bool QuoteGenerationParametersGenerationTypeParent(SelectItem parent)
        {
            return parent.Value.CompareTo(EnableGeneration) == 0;
        }

        /// <summary>
        /// Picks the schema item whose int value, cast back, equals the stored ModellingSchema.
        /// </summary>
        private bool ModellingSchemaParent(SelectItem parent)
        {
            return (ModellingSchema)parent.Value == ModellingSchema;
        }

        /// <summary>
        /// Visibility callback for the modelling schema item. It reads the current mode and period
        /// from the parent items and shows the item only for Custom mode with a period other than
        /// TICK1. It returns true only when the visibility actually changed. Example: Custom with
        /// MIN1 shows it, while Custom with TICK1 or Disabled with any period hides it.
        /// </summary>
        private bool ItemParent(SettingItemRelationParameters parameters)
        {
            QuoteGenerationParametersGenerationType? quoteGenerationParametersGenerationType = null;
            Period? period = null;
            foreach (var valuesByParentItem in parameters.RelationValuesByParentItem)
            {
                if (valuesByParentItem.Key.Name == SettingGroup + Local.EnableGeneration)
                {
                    // A value that is not a SelectItem holding the enum leaves the mode null,
                    // which counts as not Custom.
                    if (valuesByParentItem.Key.Value is SelectItem selectItem
                    && selectItem.Value is QuoteGenerationParametersGenerationType type)
                    {
                        quoteGenerationParametersGenerationType = type;
                    }
                    continue;
                }

                if (valuesByParentItem.Key.Name == SettingGroup + Local.Period)
                {
                    // A value that is not a Period gives null, and null counts as not TICK1.
                    period = valuesByParentItem.Key.Value as Period?;
                    continue;
                }
            }

            var isVisible =
                period != Period.TICK1
                && quoteGenerationParametersGenerationType ==
                QuoteGenerationParametersGenerationType.Custom;

            // No change means nothing to update, signalled by false.
            if (parameters.DependentItem.Visible == isVisible)
            {
                return false;
            }
            parameters.DependentItem.Visible = isVisible;
            return true;
        }


        /// <summary>
        /// Same rule as ItemParent, with a third condition: the schema must be EveryPrice. Example:
        /// Custom with MIN1 and EveryPrice shows the direction and step items, while OneMinute
        /// hides them.
        /// </summary>
        private bool ItemParentSchema(SettingItemRelationParameters parameters)
        {
            QuoteGenerationParametersGenerationType? quoteGenerationParametersGenerationType = null;
            Period? period = null;
            ModellingSchema? modellingSchema = null;
            foreach (var valuesByParentItem in parameters.RelationValuesByParentItem)
            {
                if (valuesByParentItem.Key.Name == SettingGroup + Local.EnableGeneration)
                {
                    if (valuesByParentItem.Key.Value is SelectItem selectItem
                    && selectItem.Value is QuoteGenerationParametersGenerationType type)
                    {
                        quoteGenerationParametersGenerationType = type;
                    }
                    continue;
                }

                if (valuesByParentItem.Key.Name == SettingGroup + Local.Period)
                {
                    period = valuesByParentItem.Key.Value as Period?;
                    continue;
                }
                if (valuesByParentItem.Key.Name == SettingGroup + Local.quotesGenerationMode)
                {
                    if (valuesByParentItem.Key.Value is SelectItem selectItem)
                    {
                        // The schema value is cast directly from the SelectItem, without the type
                        // check used for the mode.
                        modellingSchema = (ModellingSchema)selectItem.Value;
                    }
                }
            }

            var isVisible =
                period != Period.TICK1
                && quoteGenerationParametersGenerationType ==
                QuoteGenerationParametersGenerationType.Custom
                    && modellingSchema == ModellingSchema.EveryPrice;

            if (parameters.DependentItem.Visible == isVisible)
            {
                return false;
            }
            parameters.DependentItem.Visible = isVisible;
            return true;
        }

        /// <summary>
        /// Chooses the direction item matching the stored EveryPriceInsideBarDirection as the
        /// initial selection.
        /// </summary>
        private bool QuoteGenerationParametersEveryPriceInsideBarDirectionParent(SelectItem parent)
        {
            return (EveryPriceInsideBarDirection)parent.Value == EveryPriceInsideBarDirection;
        }
    }
}

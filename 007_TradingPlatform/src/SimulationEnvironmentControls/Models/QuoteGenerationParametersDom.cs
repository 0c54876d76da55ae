/*
 * Holds the parameters for generating simulated quotes in DOM mode and converts them to and from a
 * list of platform setting items. The Settings getter builds localized selectors and numeric
 * inputs, preselects the current values, and attaches relations that show or hide each item
 * depending on Period, HistoryType, ModellingSchema, the offset mode and the level size type. The
 * setter reads items back by name into this object's own properties and the inherited ones. Ask
 * and bid offsets are always stored, but they read as zero while the offset mode is Auto.
 */
namespace SimulationEnvironmentControls.Models;

using System;
using EmulatorBasedHelper;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

public sealed class QuoteGenerationParametersDom : QuoteGenerationParametersBase
{
    /// <summary>
    /// Auto makes AskOffset and BidOffset read as zero. Custom exposes the stored offsets.
    /// </summary>
    public enum QuoteGenerationParametersDomBidAskOffsetMode
    {
        Auto,
        Custom
    }

    /// <summary>
    /// LoadHistory is also the only history type for which the aggregate trade inputs below can be
    /// shown.
    /// </summary>
    private HistoryPlayerSourceType _historyType = HistoryPlayerSourceType.LoadHistory;
    /// <summary>
    /// Starts in Auto, so both offsets read as zero until Custom is selected.
    /// </summary>
    private QuoteGenerationParametersDomBidAskOffsetMode _domBidAskOffsetMode = QuoteGenerationParametersDomBidAskOffsetMode.Auto;
    private DomLevelSizeType _domLevelSizeType;
    /// <summary>
    /// The settings UI exposes this value only when DomLevelSizeType is ByPriceTickSize and the
    /// history type is not Random.
    /// </summary>
    private double _customDomLevelSize;
    public HistoryPlayerSourceType HistoryType
    {
        get { return _historyType; }
        set { _historyType = value; }
    }

    public QuoteGenerationParametersDomBidAskOffsetMode DomBidAskOffsetMode
    {
        get { return _domBidAskOffsetMode; }
        set { _domBidAskOffsetMode = value; }
    }

    /// <summary>
    /// Public backing field for AskOffset. Writing it directly skips the property, but reads
    /// through AskOffset are still masked to zero in Auto mode.
    /// </summary>
    public int askOffset = 0;

    public int AskOffset
    {
        // With askOffset at 5, this returns 0 in Auto mode and 5 in Custom mode. The setter stores
        // in either mode, so a value written during Auto appears once the mode becomes Custom.
        get => DomBidAskOffsetMode == QuoteGenerationParametersDomBidAskOffsetMode.Auto ? 0 : askOffset;
        set => askOffset = value;
    }
    public int bidOffset=0;
    public int BidOffset
    {
        // Masks the stored bid offset to zero in Auto mode in the same way as AskOffset.
        get => DomBidAskOffsetMode == QuoteGenerationParametersDomBidAskOffsetMode.Auto ? 0 : bidOffset;
        set => bidOffset = value;
    }

    public DomLevelSizeType DomLevelSizeType
    {
        get { return _domLevelSizeType; }
        set { _domLevelSizeType = value; }
    }

    public double CustomDomLevelSize
    {
        get { return _customDomLevelSize; }
        set { _customDomLevelSize = value; }
    }

    /// <summary>
    /// Each read builds a new list from the current values. Every selector's initial value comes
    /// from FirstOrDefault with one of the IsSelected predicates, so it is null when no option
    /// matches.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = new List<SettingItem>();

            settings.Add(new SettingItemPeriod(nameof(Period), Period)
            {
                Text = loc._(nameof(Period)),
                SortIndex = 20
            });

            // The same option list is filtered below to build the Random and LoadHistory
            // visibility conditions, so any change to it also changes those relations.
            var dataSources = new List<SelectItem>
            {
                new(loc._(nameof(HistoryPlayerSourceType.Combined)), HistoryPlayerSourceType.Combined),
                new(loc._(nameof(HistoryPlayerSourceType.LoadHistory)), HistoryPlayerSourceType.LoadHistory),
                new(loc._(nameof(HistoryPlayerSourceType.Classic)), HistoryPlayerSourceType.Classic),
                new(loc._(nameof(HistoryPlayerSourceType.Dom)), HistoryPlayerSourceType.Dom),
                new(loc._(nameof(HistoryPlayerSourceType.OnlyNBBO)), HistoryPlayerSourceType.OnlyNBBO),
                new(loc._(nameof(HistoryPlayerSourceType.VerticalLine)), HistoryPlayerSourceType.VerticalLine),
                new(loc._(nameof(HistoryPlayerSourceType.Random)), HistoryPlayerSourceType.Random),
            };
            settings.Add(new SettingItemSelectorLocalized(nameof(HistoryType), dataSources.FirstOrDefault(IsSelectedHistoryType), dataSources)
            { Text = loc._(nameof(HistoryType)) });

            var executionMode = new[]
            {
                new SelectItem(loc._(nameof(ModellingSchema.AccordingToHistory)), ModellingSchema.AccordingToHistory),
                new SelectItem(loc._(nameof(ModellingSchema.AlwaysBetweenBidAndAsk)), ModellingSchema.AlwaysBetweenBidAndAsk),
                new SelectItem(loc._(nameof(ModellingSchema.AlwaysMoreFavorablePriceForTrader)), ModellingSchema.AlwaysMoreFavorablePriceForTrader),
                new SelectItem(loc._(nameof(ModellingSchema.OnlyTouchBarPricesAccordingToHistory)), ModellingSchema.OnlyTouchBarPricesAccordingToHistory),
            };
            // The relation callback reads the current Period and HistoryType parent values. It
            // shows the schema selector only for non-tick periods with a non-Random source: MIN1
            // with Combined shows it, while TICK1 or Random hides it. A parent that is not present
            // stays null and compares as unequal, so it does not hide the item.
            settings.Add(new SettingItemSelectorLocalized(nameof(ModellingSchema), executionMode.FirstOrDefault(IsSelectedModellingSchema), new List<SelectItem>(executionMode))
            { SortIndex = 30, Text = loc._(nameof(ModellingSchema)), Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { [nameof(Period)] = null, [nameof(HistoryType)] = null },
                (a) => {
                    Period? period = null;
                    HistoryPlayerSourceType? historyType = null;
                    // The history type arrives as the chosen SelectItem, and its Value is unboxed
                    // through int before the enum cast.
                    foreach (var pair in a.RelationValuesByParentItem)
                    {
                        if (pair.Key.Name == nameof(Period))
                            period = pair.Key.Value as Period?;
                        else if (pair.Key.Name == nameof(HistoryType) && pair.Key.Value is SelectItem historyItem)
                            historyType = (HistoryPlayerSourceType)(int)historyItem.Value;
                    }
                    var visible = period != Period.TICK1 && historyType != HistoryPlayerSourceType.Random;
                    // Returns true only when the visibility actually changed, so an unchanged
                    // state reports no update.
                    if (a.DependentItem.Visible == visible) return false; a.DependentItem.Visible = visible; return true;
            })});

            // One relation is shared by the direction selector and TickSizeStep. Both are shown
            // only when the period is not TICK1, the source is not Random, and the schema is
            // OnlyTouchBarPricesAccordingToHistory.
            var bidDirectionRelation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { [nameof(Period)] = null, [nameof(HistoryType)] = null, [nameof(ModellingSchema)] = null },
                (a) => {
                    Period? period = null;
                    HistoryPlayerSourceType? historyType = null;
                    ModellingSchema? modellingSchema = null;
                    foreach (var pair in a.RelationValuesByParentItem)
                    {
                        if (pair.Key.Name == nameof(Period))
                            period = pair.Key.Value as Period?;
                        else if (pair.Key.Name == nameof(HistoryType) && pair.Key.Value is SelectItem historyItem)
                            historyType = (HistoryPlayerSourceType)(int)historyItem.Value;
                        else if (pair.Key.Name == nameof(ModellingSchema) && pair.Key.Value is SelectItem schemaItem)
                            modellingSchema = (ModellingSchema)(int)schemaItem.Value;
                    }
                    // Example: MIN1 with Classic and AlwaysBetweenBidAndAsk gives false and hides
                    // both items. Switching the schema to OnlyTouchBarPricesAccordingToHistory
                    // shows them.
                    var v = period != Period.TICK1 && historyType != HistoryPlayerSourceType.Random && modellingSchema == ModellingSchema.OnlyTouchBarPricesAccordingToHistory;
                    if (a.DependentItem.Visible == v) return false; a.DependentItem.Visible = v; return true;
                });

            var bidDirectionOptions = new List<SelectItem>
            {
                new(loc._(nameof(EveryPriceInsideBarDirection.UpDown)), EveryPriceInsideBarDirection.UpDown),
                new(loc._(nameof(EveryPriceInsideBarDirection.DownUp)), EveryPriceInsideBarDirection.DownUp),
                new(loc._(nameof(EveryPriceInsideBarDirection.Random)), EveryPriceInsideBarDirection.Random)
            };
            settings.Add(new SettingItemSelectorLocalized(nameof(EveryPriceInsideBarDirection), bidDirectionOptions.FirstOrDefault(IsSelectedDirection), bidDirectionOptions)
            { SortIndex = 40, Text = loc._(nameof(EveryPriceInsideBarDirection)), Relation = bidDirectionRelation });
            settings.Add(new SettingItemInteger(nameof(TickSizeStep), TickSizeStep)
            { SortIndex = 50, Text = loc._(nameof(TickSizeStep)), Relation = bidDirectionRelation });

            // Dom Offsets
            var domBidAskOffsetModeOptions = new List<SelectItem>
            {
                new(loc._(nameof(QuoteGenerationParametersDomBidAskOffsetMode.Auto)), QuoteGenerationParametersDomBidAskOffsetMode.Auto),
                new(loc._(nameof(QuoteGenerationParametersDomBidAskOffsetMode.Custom)), QuoteGenerationParametersDomBidAskOffsetMode.Custom)
            };

            // The visibility list holds every data source except Random, so the offset mode
            // selector is hidden only for Random history.
            settings.Add(new SettingItemSelectorLocalized(nameof(DomBidAskOffsetMode), domBidAskOffsetModeOptions.FirstOrDefault(IsSelectedOffsetMode), domBidAskOffsetModeOptions)
            { Text = loc._(nameof(DomBidAskOffsetMode)), SortIndex = 80,
                Relation = new SettingItemRelationVisibility(nameof(HistoryType), dataSources.Where(a => (HistoryPlayerSourceType)a.Value != HistoryPlayerSourceType.Random).ToArray()) });

            // With the And condition, the offset inputs appear only when the mode is Custom and
            // the source is also not Random.
            var domOffsetCustomModeRelation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
            {
                { nameof(DomBidAskOffsetMode), domBidAskOffsetModeOptions.Where(a => (QuoteGenerationParametersDomBidAskOffsetMode)a.Value == QuoteGenerationParametersDomBidAskOffsetMode.Custom).ToArray() },
                { nameof(HistoryType), dataSources.Where(a => (HistoryPlayerSourceType)a.Value != HistoryPlayerSourceType.Random).ToArray() }
            })
            {
                MultipleRelationCondition = MultipleRelationCondition.And
            };

            // The initial value is read through the AskOffset property, so in Auto mode the input
            // starts at 0 even when askOffset holds another number. Negative values are blocked by
            // Minimum 0.
            settings.Add(new SettingItemInteger(nameof(AskOffset), AskOffset) { SortIndex = 90, Text = loc._(nameof(AskOffset)), Minimum = 0, Relation = domOffsetCustomModeRelation });
            settings.Add(new SettingItemInteger(nameof(BidOffset), BidOffset) { SortIndex = 100, Text = loc._(nameof(BidOffset)), Minimum = 0, Relation = domOffsetCustomModeRelation });

            // The second option carries the value ByPriceTickSize, which is the case that exposes
            // CustomDomLevelSize.
            var domLevelSizeTypes = new List<SelectItem>
            {
                new(loc._(nameof(DomLevelSizeType.AsLastReadedSymbolDom)), DomLevelSizeType.AsLastReadedSymbolDom),
                new(loc._(nameof(QuoteGenerationParametersDomBidAskOffsetMode.Custom)), DomLevelSizeType.ByPriceTickSize)
            };
            settings.Add(new SettingItemSelectorLocalized(nameof(DomLevelSizeType), domLevelSizeTypes.FirstOrDefault(IsSelectedDomLevelSizeType), domLevelSizeTypes)
            { SortIndex = 105, Text = loc._(nameof(DomLevelSizeType)),
                Relation = new SettingItemRelationVisibility(nameof(HistoryType), dataSources.Where(a => (HistoryPlayerSourceType)a.Value != HistoryPlayerSourceType.Random).ToArray()) });

            // Options are matched by comparing their values as int against ByPriceTickSize. This
            // relation also requires a non-Random source.
            var domOffsetCustomOrByPriceStepTickVisibilityRelation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
            {
                { nameof(DomLevelSizeType), domLevelSizeTypes.Where(a => (int)a.Value == (int)DomLevelSizeType.ByPriceTickSize) },
                { nameof(HistoryType), dataSources.Where(a => (HistoryPlayerSourceType)a.Value != HistoryPlayerSourceType.Random).ToArray() }
            })
            {
                MultipleRelationCondition = MultipleRelationCondition.And
            };

            // Shown only when the level size type is ByPriceTickSize and the history type is not
            // Random. Minimum 0 blocks negative sizes.
            settings.Add(new SettingItemDouble(nameof(CustomDomLevelSize), CustomDomLevelSize) { SortIndex = 106, Text = loc._(nameof(CustomDomLevelSize)), Minimum = 0 , Relation = domOffsetCustomOrByPriceStepTickVisibilityRelation });

            // Trade aggregation is offered only for TICK1 periods played from LoadHistory, and
            // both conditions must hold.
            settings.Add(new SettingItemBoolean(nameof(AggregateTrades), AggregateTrades) { SortIndex = 107, Text = loc._(nameof(AggregateTrades)),
                Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                {
                    { nameof(Period), new object[] { Period.TICK1 } },
                    { nameof(HistoryType), dataSources.Where(a => (HistoryPlayerSourceType)a.Value == HistoryPlayerSourceType.LoadHistory).ToArray() }
                }){ MultipleRelationCondition = MultipleRelationCondition.And}});
            // The TimeSpan is edited as whole milliseconds, with a minimum of 1: 250 ms appears as
            // 250. The input also needs AggregateTrades to be true.
            settings.Add(new SettingItemInteger(nameof(AggregateTradesTime), (int)AggregateTradesTime.TotalMilliseconds)
            { SortIndex = 108, Text = loc._(nameof(AggregateTradesTime)), Minimum = 1, Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                {
                    { nameof(Period), new object[] { Period.TICK1 } },
                    { nameof(HistoryType), dataSources.Where(a => (HistoryPlayerSourceType)a.Value == HistoryPlayerSourceType.LoadHistory).ToArray() },
                    { nameof(AggregateTrades), new object[] { true } }
                }){ MultipleRelationCondition = MultipleRelationCondition.And} });


            return settings;
        }
        set
        {
            // Items are applied in list order and matched by name, and names not listed are
            // ignored. A value of an unexpected type throws an invalid cast exception partway
            // through, which leaves the earlier assignments in place.
            foreach (var item in value)
            {
                switch (item.Name)
                {
                    case nameof(Period):
                        Period = (Period)item.Value;
                        break;
                    case nameof(ModellingSchema):
                        // Selector items return the chosen SelectItem rather than the enum, so its
                        // Value is unboxed as int and then cast.
                        ModellingSchema = (ModellingSchema)(int)((SelectItem)item.Value).Value;
                        break;
                    case nameof(EveryPriceInsideBarDirection):
                        EveryPriceInsideBarDirection = (EveryPriceInsideBarDirection)(int)((SelectItem)item.Value).Value;
                        break;
                    case nameof(TickSizeStep):
                        TickSizeStep = (int)item.Value;
                        break;
                    case nameof(HistoryType):
                        HistoryType = (HistoryPlayerSourceType)((SelectItem)item.Value).Value;
                        break;
                    case nameof(DomBidAskOffsetMode):
                        DomBidAskOffsetMode = (QuoteGenerationParametersDomBidAskOffsetMode)(int)((SelectItem)item.Value).Value;
                        break;
                    case nameof(AskOffset):
                        // Stores the offset even in Auto mode, where reads still return zero.
                        AskOffset = (int)item.Value;
                        break;
                    case nameof(BidOffset):
                        BidOffset = (int)item.Value;
                        break;
                    case nameof(DomLevelSizeType):
                        DomLevelSizeType = (DomLevelSizeType)(int)((SelectItem)item.Value).Value;
                        break;
                    case nameof(CustomDomLevelSize):
                        CustomDomLevelSize = (double)item.Value;
                        break;
                    case nameof(AggregateTrades):
                        AggregateTrades = (bool)item.Value;
                        break;
                    case nameof(AggregateTradesTime):
                        // Turns the integer milliseconds from the input back into the TimeSpan.
                        AggregateTradesTime = TimeSpan.FromMilliseconds((long)(int)item.Value);
                        break;
                }
            }
        }
    }

    public QuoteGenerationParametersDom()
    {
    }

    /// <summary>
    /// Copies the DOM-specific values after the base constructor receives the source. AskOffset and
    /// BidOffset are read through their properties, so copying from an Auto-mode source stores 0 in
    /// both fields.
    /// </summary>
    public QuoteGenerationParametersDom(QuoteGenerationParametersDom parameters) : base(parameters)
    {
        HistoryType = parameters.HistoryType;
        DomBidAskOffsetMode = parameters.DomBidAskOffsetMode;
        AskOffset = parameters.AskOffset;
        BidOffset = parameters.BidOffset;
        DomLevelSizeType = parameters.DomLevelSizeType;
        CustomDomLevelSize = parameters.CustomDomLevelSize;
    }

    /// <summary>
    /// These predicates give FirstOrDefault in the Settings getter the option that matches each
    /// current value.
    /// </summary>
    private bool IsSelectedHistoryType(SelectItem a) => (HistoryPlayerSourceType)a.Value == HistoryType;
    private bool IsSelectedModellingSchema(SelectItem a) => (ModellingSchema)a.Value == ModellingSchema;
    private bool IsSelectedDirection(SelectItem a) => (EveryPriceInsideBarDirection)a.Value == EveryPriceInsideBarDirection;
    private bool IsSelectedOffsetMode(SelectItem a) => (QuoteGenerationParametersDomBidAskOffsetMode)a.Value == DomBidAskOffsetMode;
    private bool IsSelectedDomLevelSizeType(SelectItem a) => (DomLevelSizeType)a.Value == DomLevelSizeType;
}

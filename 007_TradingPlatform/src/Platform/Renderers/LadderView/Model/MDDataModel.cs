/*
 * Builds the rows of a market-depth ladder from the symbol's aggregated order book and colours
 * each row. RecalculateItems reads the asks and bids, totals and measures their sizes, and works
 * out best bid/ask and high/low. It then turns the window of levels starting at LevelTop into
 * MDDataItem rows, with cumulative size and a running size-weighted average price for each. The
 * new lists and totals are swapped in together under ObjectSynchronizer. Settings exposes and
 * reads back the aggregation flag, the coloring mode with each mode's own options, and three
 * size-threshold colour overrides. OnThemeChanged resets colours from the selected theme.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace Platform.Renderers.LadderView.Model;

/// <summary>
/// Keeps a scroll position (LevelTop) into the depth levels and rebuilds its visible rows on each
/// RecalculateItems call, so scrolling and settings changes take effect on the next recalculation.
/// </summary>
public class MDDataModel : Level2ModelBase, IThemeChanged
{
    #region Fields

    /// <summary>
    /// Index of the first depth level shown; 0 is the best price on each side.
    /// </summary>
    private int levelTop;

    /// <summary>
    /// Deepest level count seen on the last recalculation (the larger of the bid and ask lengths);
    /// ClampLevelTop uses it to bound scrolling.
    /// </summary>
    private int itemsCount;

    private double bidsTotal;

    private double asksTotal;

    private bool aggregateSizeByPrice;

    /// <summary>
    /// Size-threshold colour overrides, created in ascending threshold order with colours from the
    /// theme active at construction; Enabled is not set here, so entries take part only once the
    /// Settings setter or other code enables them.
    /// </summary>
    private readonly List<너.SizeLevelColor> sizeLevelColors = new()
    {
        new 너.SizeLevelColor
        {
            SellBack = Application.Instance.Themes.SelectedTheme.SellActiveColor,
            SellFont = Color.White,
            BuyBack = Application.Instance.Themes.SelectedTheme.BuyActiveColor,
            BuyFont = Color.White,
            Threshold = 100
        },
        new 너.SizeLevelColor
        {
            SellBack = Application.Instance.Themes.SelectedTheme.SellActiveColor,
            SellFont = Color.White,
            BuyBack = Application.Instance.Themes.SelectedTheme.BuyActiveColor,
            BuyFont = Color.White,
            Threshold = 200
        },
        new 너.SizeLevelColor
        {
            SellBack = Application.Instance.Themes.SelectedTheme.SellActiveColor,
            SellFont = Color.White,
            BuyBack = Application.Instance.Themes.SelectedTheme.BuyActiveColor,
            BuyFont = Color.White,
            Threshold = 300
        }
    };

    /// <summary>
    /// Cached result of "any entry in sizeLevelColors is enabled", recomputed only in the Settings
    /// setter, so rows skip the threshold lookup when nothing is enabled.
    /// </summary>
    private bool hasEnabledSizeLevelColors;

    /// <summary>
    /// Selects which of the five coloring objects below decides each row's font and back colours.
    /// </summary>
    private MDRowColoringMethodEnum coloringMethod = MDRowColoringMethodEnum.ByRows;

    #endregion

    #region Coloring

    /// <summary>
    /// One coloring object per MDRowColoringMethodEnum value; only the one matching coloringMethod
    /// is consulted during a recalculation, but all of them receive settings and theme changes.
    /// </summary>
    private readonly 넎.PriceLevelMDColoringModeCumulative defaultColoring = new 넎.PriceLevelMDColoringModeCumulative();
    private readonly 넎.PriceLevelMDColoringModeGradient cumulativeSizeColoring = new 넎.PriceLevelMDColoringModeGradient();
    private readonly 냣.PriceLevelMDColoringModeGradientPoints priceColoring = new 냣.PriceLevelMDColoringModeGradientPoints();
    private readonly 넎.RelativeToSizeColoring relativeToSizeColoring = new 넎.RelativeToSizeColoring();
    private readonly 넎.StepToMaxSizeColoring stepToMaxSizeColoring = new 넎.StepToMaxSizeColoring();

    #endregion
    
    #region Properties

    public int LevelTop { get => levelTop; private set => levelTop = value; }

    /// <summary>
    /// Reports the deepest side's level count from the last recalculation, not the number of rows
    /// currently built.
    /// </summary>
    public override int ItemsCount => itemsCount;

    public double BidsTotal { get => bidsTotal; set => bidsTotal = value; }

    public double AsksTotal { get => asksTotal; set => asksTotal = value; }

    public bool AggregateSizeByPrice { get => aggregateSizeByPrice; set => aggregateSizeByPrice = value; }

    #endregion

    /// <summary>
    /// Replaced as whole lists at the end of each RecalculateItems call rather than edited in
    /// place.
    /// </summary>
    public List<MDDataItem> AskItems = new List<MDDataItem>();
    public List<MDDataItem> BidItems = new List<MDDataItem>();

    /// <summary>
    /// Fallback row colours, used when the active coloring mode gives none; OnThemeChanged and the
    /// Settings setter overwrite them.
    /// </summary>
    public Color RowDefaultColor = Color.FromArgb(100, 44, 14);
    public Color RowFontDefaultColor = Color.FromArgb(186, 199, 215);
    public Pen SeparatorDefaultPen = new Pen(Color.Black);

    /// <inheritdoc />
    public override void RecalculateItems()
    {
        if (double.IsNaN((double)LevelTop))
            return;

        // Without a symbol there is no depth of market to read, so the previous rows stay as they
        // are.
        if (Symbol == null)
            return;

        //restrict item top position by total items count
        ClampLevelTop(ref levelTop);

        // Rows are built into local lists and published only at the end, so readers never see a
        // half-built ladder.
        var askItems = new List<MDDataItem>();
        var bidItems = new List<MDDataItem>();
        // maxSize is the largest single-level size across both sides, set once both loops below
        // have run.
        this.maxSize = 0;
        double totalBids = 0, totalAsks = 0;
        // A custom tick size, when set, replaces the symbol's own for both aggregation and price
        // rounding.
        var tickSize = CustomTickSize.IsNanOrDefault() ? Symbol.TickSize : CustomTickSize;
        // With AggregateSizeByPrice on, levels at the same price are merged; otherwise each quote
        // stays a separate level.
        var parameters = new GetDepthOfMarketParameters
        {
            GetLevel2ItemsParameters = new GetLevel2ItemsParameters
            {
                AggregateMethod = AggregateSizeByPrice ? AggregateMethod.ByPriceLVL : AggregateMethod.None,
                CustomTickSize = tickSize
            }
        };

        var depthOfMarketAggregatedCollections = Symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(parameters);
        var asks = depthOfMarketAggregatedCollections.Asks;
        // Min and max here feed only the RelativeToSize and StepToMaxSize modes, which scale a
        // row's colour against its own side's range.
        double maxSizeAsks = 0.0;
        double minSizeAsks = 0.0;
        foreach (var ask in asks)
        {
            if (maxSizeAsks < ask.Size)
            {
                maxSizeAsks = ask.Size;
            }

            if (minSizeAsks > ask.Size)
            {
                minSizeAsks = ask.Size;
            }

            totalAsks += ask.Size;
        }

        var bids = depthOfMarketAggregatedCollections.Bids;
        double maxSizeBids = 0.0;
        double minSizeBids = 0.0;
        
        foreach (var bid in bids)
        {
            if (maxSizeBids < bid.Size)
            {
                maxSizeBids = bid.Size;
            }

            if (minSizeBids > bid.Size)
            {
                minSizeBids = bid.Size;
            }

            totalBids += bid.Size;
        }

        // Example: ask max 40 and bid max 65 give maxSize 65.
        this.maxSize = Math.Max(maxSizeBids, maxSizeAsks);
        // Best bid comes from the top book level, else from the symbol's last bid, else 0; every
        // source is rounded to the tick size in use. The ask below follows the same order.
        if (bids.Length > 0)
            this.CurrentBid = Symbol.RoundPriceToTickSize(bids[0].Price, tickSize);
        else if (!double.IsNaN(Symbol.Bid))
            this.CurrentBid = Symbol.RoundPriceToTickSize(Symbol.Bid, tickSize);
        else
            this.CurrentBid = 0.0;

        if (asks.Length > 0)
        {
            this.CurrentAsk = Symbol.RoundPriceToTickSize(asks[0].Price, tickSize);
        }
        else if (!double.IsNaN(Symbol.Ask))
        {
            this.CurrentAsk = Symbol.RoundPriceToTickSize(Symbol.Ask, tickSize);
        }
        else
            this.CurrentAsk = 0.0;

        this.CurrentHigh = Symbol.RoundPriceToTickSize(Symbol.High, tickSize);
        this.CurrentLow = Symbol.RoundPriceToTickSize(Symbol.Low, tickSize);
        var top = LevelTop;
        // Recorded as itemsCount at the end, so the next clamp knows how far the deeper side
        // reaches.
        var maximumLevelIndex = Math.Max(bids.Length, asks.Length);
        // The window covers TickOnScalperCount + 1 levels. Example: top 5 and TickOnScalperCount
        // 20 give indexes 5 through 25, which is 21 rows. A side with fewer levels yields fewer
        // rows.
        var bottom = top + TickOnScalperCount + 1;
        // Offsets and averages start at zero for each call and add up only the levels inside the
        // window, not the ones above top.
        double askOffset = 0, bidOffset = 0, askAvg = 0, bidAvg = 0, askAvgSum = 0, bidAvgPrice = 0;
        
        #region Calculate Colors

        // Only these three modes need a per-call Prepare over the whole book with the current top;
        // the two size-based modes work from each row's size alone.
        switch (coloringMethod)
        {
            case MDRowColoringMethodEnum.ByRows:
                defaultColoring.Prepare(asks, bids, top);
                break;
            case MDRowColoringMethodEnum.ByCumulativeSize:
                cumulativeSizeColoring.Prepare(asks, bids, top);
                break;
            case MDRowColoringMethodEnum.ByPrice:
                priceColoring.Prepare(asks, bids, top);
                break;
        }

        #endregion
        
        // Ask and bid rows are built in the same pass but appended independently, so the two lists
        // can differ in length.
        for (int index = top; index < bottom; ++index)
        {
            if (asks.Length > index)
            {
                var askItem = asks[index];
                // Cumulative ask size from the top of the window down to this level.
                askOffset += askItem.Size;
                // Running size-weighted average price. Example: 10 at 100.0 gives (0·0 +
                // 100·10)/10 = 100; then 30 at 100.5 gives (100·10 + 100.5·30)/(10 + 30) = 4015/40
                // = 100.375.
                askAvg = (askAvg * askAvgSum + askItem.Price * askItem.Size) / (askAvgSum + askItem.Size);
                askAvgSum = askOffset;

                // Theme defaults apply unless the active mode below replaces them.
                Color rowColor = RowDefaultColor;
                Color rowFontColor = this.RowFontDefaultColor;
                Pen separator = this.SeparatorDefaultPen;

                switch (coloringMethod)
                {
                    case MDRowColoringMethodEnum.ByRows:
                        (rowFontColor, rowColor) = defaultColoring.
                            GetColors(MDOrderSide.Offer);
                        break;
                    case MDRowColoringMethodEnum.ByCumulativeSize:
                        (rowFontColor, rowColor) = cumulativeSizeColoring
                            .GetColors(MDOrderSide.Offer, index);
                        break;
                    case MDRowColoringMethodEnum.ByPrice:
                        (rowFontColor, rowColor) = priceColoring
                            .GetColors(MDOrderSide.Offer, index);
                        break;
                    case MDRowColoringMethodEnum.RelativeToSize:
                        (rowFontColor, rowColor) = relativeToSizeColoring
                            .낿(MDOrderSide.Offer, minSizeAsks, maxSizeAsks, askItem.Size);
                        break;
                    case MDRowColoringMethodEnum.StepToMaxSize:
                        (rowFontColor, rowColor) = stepToMaxSizeColoring
                            .낿(MDOrderSide.Offer, minSizeAsks, maxSizeAsks, askItem.Size);
                        break;
                }

                // A size-threshold override beats the coloring mode. The list is sorted ascending
                // by the setter, so LastOrDefault picks the highest enabled threshold not above
                // the size. Example: with 100, 200 and 300 enabled, a size of 250 takes the 200
                // entry and a size of 50 takes none.
                if (hasEnabledSizeLevelColors)
                {
                    var mddvc = sizeLevelColors.LastOrDefault(a => a.Enabled && askItem.Size >= a.Threshold);
                    
                    if (mddvc != null)
                    {
                        rowColor = mddvc.SellBack;
                        rowFontColor = mddvc.SellFont;
                    }
                }

                // Ask rows use the sell colours of the override; bid rows use the buy colours.
                var item = new MDDataItem
                {
                    Type = ScalperDataItemType.Ask,
                    Price = askItem.Price,
                    Size = askItem.Size,
                    QuoteDateTime = askItem.QuoteTime,
                    낒냤넏 = askOffset,
                    낒냤냧 = askAvg,
                    Broker = askItem.MMID,

                    BackColor = rowColor,
                    FontColor = rowFontColor,

                    separatorPen = separator
                };

                askItems.Add(item);
            }

            if (bids.Length > index)
            {
                var bidItem = bids[index];
                bidOffset += bidItem.Size;
                // Same running average as the asks, with bidAvgPrice holding the cumulative bid
                // size before this level.
                bidAvg = (bidAvg * bidAvgPrice + bidItem.Price * bidItem.Size) / (bidAvgPrice + bidItem.Size);

                bidAvgPrice = bidOffset;

                Color rowColor = RowDefaultColor;
                Color rowFontColor = this.RowFontDefaultColor;
                Pen separator = this.SeparatorDefaultPen;

                switch (coloringMethod)
                {
                    case MDRowColoringMethodEnum.ByRows:
                        (rowFontColor, rowColor) = defaultColoring
                            .GetColors(MDOrderSide.Bid);
                        break;
                    case MDRowColoringMethodEnum.ByCumulativeSize:
                        (rowFontColor, rowColor) = cumulativeSizeColoring
                            .GetColors(MDOrderSide.Bid, index);
                        break;
                    case MDRowColoringMethodEnum.ByPrice:
                        (rowFontColor, rowColor) = priceColoring
                            .GetColors(MDOrderSide.Bid, index);
                        break;
                    case MDRowColoringMethodEnum.RelativeToSize:
                        (rowFontColor, rowColor) = relativeToSizeColoring
                            .낿(MDOrderSide.Bid, minSizeBids, maxSizeBids, bidItem.Size);
                        break;
                    case MDRowColoringMethodEnum.StepToMaxSize:
                        (rowFontColor, rowColor) = stepToMaxSizeColoring
                            .낿(MDOrderSide.Bid, minSizeBids, maxSizeBids, bidItem.Size);
                        break;
                }

                if (hasEnabledSizeLevelColors)
                {
                    var mddvc = sizeLevelColors.LastOrDefault(a => a.Enabled && bidItem.Size >= a.Threshold);
                    if (mddvc != null)
                    {
                        rowColor = mddvc.BuyBack;
                        rowFontColor = mddvc.BuyFont;
                    }
                }

                var item =
                    new MDDataItem
                    {
                        Type = ScalperDataItemType.Bid,
                        Price = bidItem.Price,
                        Size = bidItem.Size,
                        QuoteDateTime = bidItem.QuoteTime,
                        낒냤넏 = bidOffset,
                        낒냤냧 = bidAvg,
                        Broker = bidItem.MMID,

                        BackColor = rowColor,
                        FontColor = rowFontColor,

                        separatorPen = separator
                    };

                bidItems.Add(item);
            }
        }

        
        // All five values are assigned under one lock, so code that takes ObjectSynchronizer sees
        // the new lists together with their matching count and totals.
        lock (ObjectSynchronizer)
        {
            this.AskItems = askItems;
            this.BidItems = bidItems;
            itemsCount = maximumLevelIndex;
            this.BidsTotal = totalBids;
            this.AsksTotal = totalAsks;
        }
    }

    /// <summary>
    /// Scrolls back to the best prices; the rows change on the next RecalculateItems.
    /// </summary>
    public override void ResetScale()
    {
        LevelTop = 0;
    }

    /// <summary>
    /// Moves the window deeper by delta, capped by ClampLevelTop at the limit from the last
    /// recalculation.
    /// </summary>
    internal override void 낿(int delta)
    {
        var newTop = LevelTop + delta;
        ClampLevelTop(ref newTop);
        LevelTop = newTop;
    }

    /// <summary>
    /// Moves the window back toward the best prices by delta, floored at 0.
    /// </summary>
    internal override void 낒(int delta)
    {
        var newTop = LevelTop - delta;

        if (newTop < 0)
            newTop = 0;

        LevelTop = newTop;
    }

    /// <summary>
    /// Caps top so that a full window of TickOnScalperCount levels still fits. Example: itemsCount
    /// 30 and TickOnScalperCount 20 give maxTop 10, so a requested top of 25 becomes 10.
    /// </summary>
    private void ClampLevelTop(ref int top)
    {
        //restrict item top position by total items count.
        //Ex. if we have only 50 items, but want to setup top level == 100, then top level will be 50.
        var maxTop = itemsCount - TickOnScalperCount;

        // When there are fewer levels than a window holds, the only allowed top is 0.
        if (maxTop < 0)
            maxTop = 0;

        if (top > maxTop)
            top = maxTop;
    }

    #region Settings

    /// <inheritdoc />
    public override IList<SettingItem> Settings
    {
        get
        {
            // Settings are added to the base class's list; SortIndex decides where each one
            // appears.
            var settings = base.Settings;

            //Additional settings
            settings.Add(
                new SettingItemBoolean(g.qf.낣냬(),
                    AggregateSizeByPrice)
                {
                    Text = loc._(g.qf.낣납()),
                    SortIndex = 29
                });

            // An existing base setting, when present, is shown only while the aggregation flag
            // just added is true.
            if (settings.TryGetItemByName(g.qf.낒냎(), out var aggregationDependentSetting))
            {
                aggregationDependentSetting.Relation = new SettingItemRelationVisibility(
                    g.qf.낣냬(),
                    true);
            }

            // The selector has one entry per MDRowColoringMethodEnum value, keyed by its int
            // value, which the setter casts back.
            var coloringMethodSelector = new List<SelectItem>();
            
            foreach (MDRowColoringMethodEnum enumValue in Enum.GetValues(typeof(MDRowColoringMethodEnum)))
            {
                coloringMethodSelector.Add(new SelectItem(enumValue.GetDescription(), (int)enumValue)
                    {Text = loc._(enumValue.GetDescription())});
            }

            settings.Add(
                new SettingItemSelectorLocalized(g.qf.낣냯(),
                    coloringMethodSelector.GetItemByValue<int>((int)coloringMethod),
                    coloringMethodSelector)
                {
                    Text = loc._(g.qf.낣냂()),
                    SortIndex = 2
                }
            );

            // Each mode's own settings are tied to the selector entry for that mode, so only the
            // active mode's options are visible.
            var defaultSelectorRelations = this.GetDefaultColoringSettings(coloringMethodSelector);
            var cumulativeSizeSelectorRelations = this.GetCumulativeSizeColoringSettings(coloringMethodSelector);
            var byPriceSelectorRelations = this.GetPriceColoringSettings(coloringMethodSelector);
            var relativeToSizeSelectorRelations = this.GetRelativeToSizeColoringSettings(coloringMethodSelector);
            var stepToMaxSizeSelectorRelations = this.GetStepToMaxSizeColoringSettings(coloringMethodSelector);

            settings.AddRange(defaultSelectorRelations);
            settings.AddRange(cumulativeSizeSelectorRelations);
            settings.AddRange(byPriceSelectorRelations);
            settings.AddRange(relativeToSizeSelectorRelations);
            settings.AddRange(stepToMaxSizeSelectorRelations);

            // The threshold-colour settings share one separator group, and their sort indexes
            // start at 100.
            var separatorGroup = new SettingItemSeparatorGroup(g.qf.낣너(), 100);


            // Three settings per entry: with three entries sortIndex runs from 100 to 108.
            int sortIndex = 100;

            for (int index = 0; index < sizeLevelColors.Count; index++)
            {
                var value = sizeLevelColors[index];

                // The relation lambda captures this entry object and reads value.Enabled when it
                // runs, so it reflects what the setter last stored there.
                SettingItemRelation relation = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>>()
                    {
                        {$"{g.qf.낣난()}{index}{g.qf.낣냣()}", null}
                    }, parameters =>
                    {
                        // The return value tells the caller whether visibility flipped. If
                        // anything throws, the exception is swallowed and the value reached so far
                        // is returned.
                        bool result = false;
                        try
                        {
                            var isEnable = value.Enabled;
                            result = parameters.DependentItem.Visible != isEnable;
                            parameters.DependentItem.Visible = isEnable;

                            if (isEnable)
                                parameters.DependentItem.Update();
                        }
                        catch
                        {
                            // ignored
                        }

                        //because the visibility has changed we need to recalc it and update
                        return result;
                    });

                // Keys are built from the entry's position in the list. The setter sorts by
                // threshold, so positions, and the settings that go with them, follow ascending
                // threshold order after each apply.
                settings.Add(
                    new SettingItemDouble($"{g.qf.낣난()}{index}{g.qf.낣냣()}",
                        value.Threshold)
                    {
                        Text = loc._(g.qf.낣넎()),
                        UseEnabilityToggler = true,
                        Enabled = value.Enabled,
                        Increment = 0.00000001,
                        DecimalPlaces = 8,
                        SortIndex = sortIndex++,
                        SeparatorGroup = separatorGroup
                    });
                
                // The sell colour pair is stored with Color1 as the font and Color2 as the back
                // colour, matching how the setter reads it.
                settings.Add(
                    new SettingItemPairColor(
                        $"{g.qf.낣난()}{index}{g.qf.낣냤()}"
                        , new PairColor(value.SellFont, value.SellBack, loc._(g.qf.냔())
                            , loc._(g.qf.냦())))
                    {
                        Text = loc._(g.qf.낣냡()),
                        SortIndex = sortIndex++,
                        Relation = relation,
                        SeparatorGroup = separatorGroup
                    });
                
                settings.Add(
                    new SettingItemPairColor(
                        $"{g.qf.낣난()}{index}{g.qf.낣낙()}"
                        , new PairColor(value.BuyFont, value.BuyBack, loc._(g.qf.냔())
                            , loc._(g.qf.냦())))
                    {
                        Text = loc._(g.qf.낣낗()),
                        SortIndex = sortIndex++,
                        Relation = relation,
                        SeparatorGroup = separatorGroup
                    });

            }

            return settings;
        }
        set
        {
            // The base settings are applied first, then the values this class adds are read by the
            // same keys the getter used.
            base.Settings = value;
            var settings = new SettingsHolder(value);
            // The default row colour pair is read with Color1 as the font and Color2 as the back
            // colour.
            if (settings.TryGetValue(g.qf.낣낤(), out var item))
            {
                var color = (PairColor)item.Value;
                RowFontDefaultColor = color.Color1;
                RowDefaultColor = color.Color2;

            }
            
            // Every coloring object receives the settings, whatever mode is active, so switching
            // modes later keeps each one's options.
            this.defaultColoring.ApplySettings(settings);
            this.cumulativeSizeColoring.ApplySettings(settings);
            this.priceColoring.ApplySettings(settings);
            this.relativeToSizeColoring.낿(settings);
            this.stepToMaxSizeColoring.낿(settings);
            
            if (settings.TryGetValue(g.qf.낣냬(), out item))
            {
                AggregateSizeByPrice = (bool)item.Value;
            }

            // The selector's stored value is an int and is cast back to the enum.
            if (settings.TryGetValue(g.qf.낣냯(), out item))
            {
                coloringMethod = (MDRowColoringMethodEnum)(int)((SelectItem)item.Value).Value;
            }

            // An entry whose keys are not present keeps its current values.
            for (int index = 0; index < sizeLevelColors.Count; index++)
            {
                var color = sizeLevelColors[index];

                // The threshold setting also carries the entry's on/off state through its Enabled
                // flag.
                if (settings.TryGetValue($"{g.qf.낣난()}{index}{g.qf.낣냣()}", out item))
                {
                    color.Threshold = (double)item.Value;
                    color.Enabled = item.Enabled;
                }

                if (settings.TryGetValue($"{g.qf.낣난()}{index}{g.qf.낣냤()}", out item))
                {
                    var pair = (PairColor)item.Value;
                    color.SellFont = pair.Color1;
                    color.SellBack = pair.Color2;
                }

                if (settings.TryGetValue($"{g.qf.낣난()}{index}{g.qf.낣낙()}", out item))
                {
                    var pair = (PairColor)item.Value;
                    color.BuyFont = pair.Color1;
                    color.BuyBack = pair.Color2;
                }
            }

            // The flag is computed before sorting; sorting changes only the order, not which
            // entries are enabled.
            hasEnabledSizeLevelColors = sizeLevelColors.Any(a => a.Enabled);
            // The ascending order is what lets LastOrDefault in RecalculateItems pick the highest
            // threshold a size reaches.
            sizeLevelColors.Sort((a1, a2) => a1.Threshold.CompareTo(a2.Threshold));
        }
    }
    
    /// <summary>
    /// Ties the ByRows options to the selector entry for ByRows; the four methods below do the same
    /// for their own modes.
    /// </summary>
    private IList<SettingItem> GetDefaultColoringSettings(List<SelectItem> items)
    {
        SettingItemRelationVisibility relation = new SettingItemRelationVisibility(
            g.qf.낣냯(),
            items.FirstOrDefault(item => (int)item.Value == 
                                      (int)MDRowColoringMethodEnum.ByRows));
        
        return defaultColoring.GetSettings(relation);
    }
    
    private IList<SettingItem> GetCumulativeSizeColoringSettings(List<SelectItem> items)
    {
        SettingItemRelationVisibility relation = new SettingItemRelationVisibility(
            g.qf.낣냯(),
            items.FirstOrDefault(item => (int)item.Value == 
                                  (int)MDRowColoringMethodEnum.ByCumulativeSize));
        
        return cumulativeSizeColoring.GetSettings(relation);
    }
    
    private IList<SettingItem> GetPriceColoringSettings(List<SelectItem> items)
    {
        SettingItemRelationVisibility relation = new SettingItemRelationVisibility(
            g.qf.낣냯(),
            items.FirstOrDefault(item => (int)item.Value == 
                                  (int)MDRowColoringMethodEnum.ByPrice));
        
        return priceColoring.GetSettings(relation);
    }
    
    private IList<SettingItem> GetRelativeToSizeColoringSettings(List<SelectItem> items)
    {
        SettingItemRelationVisibility relation = new SettingItemRelationVisibility(
            g.qf.낣냯(),
            items.FirstOrDefault(item => (int)item.Value == 
                                  (int)MDRowColoringMethodEnum.RelativeToSize));
        
        return relativeToSizeColoring.낿(relation);
    }
    
    private IList<SettingItem> GetStepToMaxSizeColoringSettings(List<SelectItem> items)
    {
        SettingItemRelationVisibility relation = new SettingItemRelationVisibility(
            g.qf.낣냯(),
            items.FirstOrDefault(item => (int)item.Value == 
                                  (int)MDRowColoringMethodEnum.StepToMaxSize));
        
        return stepToMaxSizeColoring.낿(relation);
    }

    #endregion

    /// <inheritdoc />
    public void OnThemeChanged()
    {
        // Custom threshold colours are replaced with the new theme's sell and buy colours and
        // white text; thresholds and enabled states stay as they are.
        foreach (var value in sizeLevelColors)
        {
            value.SellBack = Application.Instance.Themes.SelectedTheme.SellActiveColor;
            value.SellFont = Color.White;
            value.BuyBack = Application.Instance.Themes.SelectedTheme.BuyActiveColor;
            value.BuyFont = Color.White;
        }

        this.defaultColoring.OnThemeChanged();
        this.cumulativeSizeColoring.OnThemeChanged();
        this.priceColoring.OnThemeChanged();
        this.relativeToSizeColoring.OnThemeChanged();
        this.stepToMaxSizeColoring.OnThemeChanged();

        // Row defaults follow the theme; a new separator pen is created on each theme change.
        this.RowDefaultColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        this.RowFontDefaultColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        this.SeparatorDefaultPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
    }
}

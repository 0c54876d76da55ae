/*
 * Draws one quantity per ladder price row, taking each value from a subclass's GetData. It can
 * also highlight the last-trade row when the cache marks this column's level type as changed
 * there. Draw first scans every row for the minimum and maximum values when histogram or right
 * alignment is in use. It then paints each row's back bar, an optional border and the formatted
 * text, and widens PriceColumnTextSize to fit the text. Eleven ColorResource fields hold the
 * colors: OnThemeChanged resets nine of them from the theme, the Settings getter exposes all
 * eleven and the setter writes them back.
 */
namespace ScalperPriceLadder.Columns;

using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

/// <summary>
/// Represents a base class for columns draws formatted bid/ask values in the DOM.
/// </summary>
internal abstract class LevelColumnBase : ScalperColumnBase, IScalperColumnBase
{
    /// <summary>
    /// Text color of a highlighted row when the price direction is Up. Its setting is the first
    /// color of the up-trade pair.
    /// </summary>
    protected readonly ColorResource primaryForeBrush;
    /// <summary>
    /// Back bar of a highlighted row when the direction is Down. Its setting is the second color of
    /// the down-trade pair.
    /// </summary>
    protected readonly ColorResource bestAskForeBrush;
    /// <summary>
    /// Border of a highlighted row when the direction is Up.
    /// </summary>
    protected readonly ColorResource bestBidForeBrush;
    /// <summary>
    /// Border of a highlighted row when the direction is Down.
    /// </summary>
    protected readonly ColorResource emulatorBasedAskForeBrush;
    /// <summary>
    /// Back bar of a highlighted row when the direction is Up.
    /// </summary>
    protected readonly ColorResource emulatorBasedBidForeBrush;
    /// <summary>
    /// Text color of a highlighted row when the direction is neither Up nor Down.
    /// </summary>
    protected readonly ColorResource emulatorBasedTextForeBrush;

    /// <summary>
    /// Border of a highlighted row when the direction is neither Up nor Down.
    /// </summary>
    protected readonly ColorResource nonExecutableForeBrush;
    /// <summary>
    /// Text color of a highlighted row when the direction is Down.
    /// </summary>
    protected readonly ColorResource executableForeBrush;
    /// <summary>
    /// Back bar of a highlighted row when the direction is neither Up nor Down.
    /// </summary>
    protected readonly ColorResource executableTextForeBrush;

    /// <summary>
    /// Default back bar for rows that are not highlighted. The cumulative subclasses also color it
    /// from the theme.
    /// </summary>
    protected readonly ColorResource locSecondaryTextBrush;

    /// <summary>
    /// Default text color, exposed as the first color of the default pair. The cumulative
    /// subclasses return it from GetForeBrush.
    /// </summary>
    protected readonly ColorResource primaryTextBrush;

    /// <summary>
    /// These rectangles are kept between calls. Draw sets their X, width and height once per call
    /// and only their Y for each row.
    /// </summary>
    private Rectangle rectLevelRow;
    private Rectangle rectLevelText;
    private Rectangle rectLevelCell;
    private bool highlightLastTrade;

    private bool isActiveCacheClient;

    /// <summary>
    /// When false, Draw paints only the last-trade row and skips every other price.
    /// </summary>
    private readonly bool emulatorBasedOrderDepthSource;

    /// <summary>
    /// Value shown for a price. Draw skips rows where it is 0 or NaN.
    /// </summary>
    public abstract double GetData(double price);

    /// <summary>
    /// Checked against a cache entry's ChangedLevels flags to decide whether the last-trade row
    /// counts as changed for this column.
    /// </summary>
    public abstract RecentCumulativeLevelType LevelType { get; }

    /// <summary>
    /// Gets bool value indicating last trade of the instrument should be highlighted or not
    /// </summary>
    public bool HighlightLastTrade
    {
        get => this.highlightLastTrade;
        protected set => this.highlightLastTrade = value;
    }

    /// <summary>
    /// <inheritdoc />
    /// </summary>
    /// <remarks>
    /// If <see cref="Visible"/> set <see cref="IsActiveCacheClient"/> to the same value.
    /// It means that cache is populated when column is visible.
    /// </remarks>
    public override bool Visible
    {
        get => base.Visible;
        set
        {
            // The flag is updated before the base setter runs, so any code that base.Visible
            // reaches already sees the new value.
            this.IsActiveCacheClient = value;
            base.Visible = value;
        }
    }

    /// <summary>
    /// Within this class it changes only through the Visible setter.
    /// </summary>
    public bool IsActiveCacheClient
    {
        get => this.isActiveCacheClient;
        private set => this.isActiveCacheClient = value;
    }

    public LevelColumnBase(ScalperGeneralSettings settings, Level2ModelBase scalperObject, bool isEmulatorBasedOrderDepthSource, IModifierKeys modifierKeys) : base(settings, scalperObject, modifierKeys)
    {
        // All eleven brushes start here without an assigned color. Their colors come from
        // OnThemeChanged and from the Settings setter.
        this.emulatorBasedAskForeBrush = new ColorResource();
        this.emulatorBasedTextForeBrush = new ColorResource();
        this.bestAskForeBrush = new ColorResource();
        this.bestBidForeBrush = new ColorResource();
        this.nonExecutableForeBrush = new ColorResource();
        this.executableForeBrush = new ColorResource();
        this.primaryForeBrush = new ColorResource();
        this.executableTextForeBrush = new ColorResource();
        this.emulatorBasedBidForeBrush = new ColorResource();
        this.locSecondaryTextBrush = new ColorResource();
        this.primaryTextBrush = new ColorResource();

        this.IsSupportedHighlightingBestAsk = true;
        this.IsSupportedHighlightingBestBid = true;
        this.IsSupportedHighlightingLastTrade = true;
        this.IsSupportedHighlightingSpread = false;
        this.IsSupportedValueVisualisationSettings = false;
        // Off by default. The cumulative subclasses turn it on after this constructor returns.
        this.EnabledTotal = false;
        this.emulatorBasedOrderDepthSource = isEmulatorBasedOrderDepthSource;
    }

    /// <summary>
    /// <inheritdoc />
    /// </summary>
    public override void Draw(Graphics gr)
    {
        // The base class draws first, and the rows are painted over its output.
        base.Draw(gr);

        // Nothing row-specific is drawn when the column is hidden or has no ladder model.
        if (!this.Visible || this.ScalperObject == null)
        {
            return;
        }

        // A null ContentFont falls back to the layout's main text font.
        var font = this.ContentFont ?? this.LayoutManager.MainTextFont;

        ColorResource borderColor = null;
        // Each row is one tick high. The text rectangle is inset 2px on each side and the border
        // cell 1px, and the cell is also 2px shorter so its outline fits inside the row. For
        // example, a column at X=100 with width 80 gives text X=102, width 76, and cell X=101,
        // width 78.
        this.rectLevelRow.Height = this.rectLevelText.Height = this.ScalperObject.Tick_HeightPixel;
        this.rectLevelRow.X = this.Rectangle.X;
        this.rectLevelRow.Width = this.Rectangle.Width;
        this.rectLevelText.X = this.rectLevelRow.X + 2;
        this.rectLevelText.Width = this.rectLevelRow.Width - 4;
        this.rectLevelCell.X = this.rectLevelRow.X + 1;
        this.rectLevelCell.Width = this.rectLevelRow.Width - 2;
        this.rectLevelCell.Height = this.rectLevelRow.Height - 2;

        // The limits start inverted so that the first value sets both. If the scan does not run,
        // or finds only NaN, they reach AllocateDataBackBrush unchanged.
        var minLevel = double.MaxValue;
        var maxLevel = double.MinValue;

        // The value range is computed only when right alignment or histogram visualisation needs
        // it.
        if (this.CellHorisontalAllignment == ColumnCelllHorisontalAllignment.Right ||
            this.ValueVisualisationType == ValueVisualisationType.Histogram)
        {
            // get limits of visible table
            for (var i = 0; i < this.ScalperObject.Items.Count; i++)
            {
                var item = this.ScalperObject.Items[i];

                var data = this.GetData(item.Price);

                // This test is false only for NaN, so NaN values are left out of the range while
                // zeros count.
                if (data >= 0 || data <= 0)
                {
                    if (data > maxLevel)
                    {
                        maxLevel = data;
                    }

                    if (data < minLevel)
                    {
                        minLevel = data;
                    }
                }
            }
        }

        for (var i = 0; i < this.ScalperObject.Items.Count; i++)
        {
            var item = this.ScalperObject.Items[i];

            var isLastTradeItem = item.AdditionalType.HasFlag(ScalperDataItemAdditionalType.Last);

            // With a non-emulator depth source, only the last-trade row is drawn.
            if (!this.emulatorBasedOrderDepthSource && !isLastTradeItem)
            {
                continue;
            }

            var data = this.GetData(item.Price);

            // Zero or NaN rows stay empty, and this includes prices with no cache entry, for which
            // the cumulative subclasses return 0.
            if (data == 0 || double.IsNaN(data))
            {
                continue;
            }

            Brush backBrushToUse = null;
            // The row index sets the vertical position. For example, i=3 with a tick height of 18
            // and Rectangle.Y=40 gives Y=94.
            var rowPositionY = (i * this.ScalperObject.Tick_HeightPixel) + this.Rectangle.Y;

            this.rectLevelRow.Y = rowPositionY;
            this.rectLevelText.Y = rowPositionY;

            Brush cellBrushFromResource = null;
            // GetForeBrush must return a SolidBrush. This wrapper is disposed at the end of each
            // loop iteration, after its brush has been used for the text.
            using var rowTextColor = new ColorResource(((SolidBrush)this.GetForeBrush(i)).Color);
            var textBaseColor = rowTextColor;
            // The && chain reaches the cache only for the last-trade row. It is true only when
            // that price's entry flags this column's LevelType as changed.
            var amountChanged = isLastTradeItem && this.EmulatorBasedHelper.RecentCumulativeLevelsCache.TryGetEntry(item.Price, out var entity) && entity.ChangedLevels.HasFlag(this.LevelType);

            Brush foreBrushFromResource = null;
            // The configured brushes are used only in the non-highlight branch and for the
            // last-trade bracket at the end of the loop.
            var brushes = this.GetConfiguredDOMItemBrushes(item);

            // Highlighting takes precedence over the configured DOM brushes, and the price
            // direction picks the text, back and border colors.
            if (this.HighlightLastTrade && amountChanged)
            {
                // get color for highlighting of approved data item.
                if (this.EmulatorBasedHelper.CurrentPriceDirection == TradePriceDirection.Down)
                {
                    textBaseColor = this.executableForeBrush;
                    backBrushToUse = this.bestAskForeBrush.Brush;
                    borderColor = this.emulatorBasedAskForeBrush;
                }
                else if (this.EmulatorBasedHelper.CurrentPriceDirection == TradePriceDirection.Up)
                {
                    textBaseColor = this.primaryForeBrush;
                    backBrushToUse = this.emulatorBasedBidForeBrush.Brush;
                    borderColor = this.bestBidForeBrush;
                }
                else
                {
                    textBaseColor = this.emulatorBasedTextForeBrush;
                    backBrushToUse = this.executableTextForeBrush.Brush;
                    borderColor = this.nonExecutableForeBrush;
                }
            }
            else
            {
                // The default back bar, which a configured cell brush replaces below.
                backBrushToUse = this.locSecondaryTextBrush.Brush;

                if (brushes.Type != DOMItemBrushesType.None)
                {
                    if (brushes.FontBrush != null)
                    {
                        foreBrushFromResource = brushes.FontBrush;
                    }

                    if (brushes.CellBrush != null)
                    {
                        cellBrushFromResource = brushes.CellBrush;
                    }
                }
            }

            // A configured cell brush wins over the back brush chosen above.
            var brushToUse = cellBrushFromResource ?? backBrushToUse;

            if (brushToUse != null)
            {
                var dataRectangle = this.rectLevelRow;
                // The rectangle is passed as a copy, so whatever AllocateDataBackBrush does to it
                // leaves rectLevelRow unchanged for the later steps.
                this.AllocateDataBackBrush(gr, data, minLevel, maxLevel, (SolidBrush)brushToUse, ref dataRectangle);
            }

            // borderColor is set only in the highlight branch. With HighlightLastTrade off it
            // stays null, so no border is drawn.
            if (amountChanged && borderColor != null)
            {
                // The cell sits 1px below the row top, inside the row's bounds.
                this.rectLevelCell.Y = this.rectLevelText.Y + 1;

                gr.DrawRectangle(borderColor.Pen, this.rectLevelCell);
            }

            // A configured font brush wins; otherwise the highlight or default text color is used.
            foreBrushFromResource ??= textBaseColor.Brush;

            // Quantities are formatted in lots when the application says so for this symbol's
            // type.
            var formattedValue = this.LayoutManager.FormattedValueProvider.FormatQuantity(data, this.ScalperObject.Symbol, Application.Instance.NeedDisplayQuantityInLots(this.ScalperObject.Symbol.SymbolType));
            gr.DrawString(formattedValue, font, foreBrushFromResource, this.rectLevelText, this.roughTextFormat);

            var formattedSize = (int)gr.MeasureString(formattedValue, font).Width;
            // The width only grows here: the widest text seen plus 6px of padding. For example, a
            // measured width of 41 raises a stored value of 40 to 47.
            this.PriceColumnTextSize = Math.Max(this.PriceColumnTextSize, formattedSize + 6);

            // The last-trade bracket is drawn only when a bracket pen and a configured cell brush
            // both exist.
            if (isLastTradeItem && brushes.BracketPen != null && cellBrushFromResource != null)
            {
                this.ShowLastTradeBorders(gr, this.rectLevelRow, brushes.BracketPen);
            }
        }
    }

    public override void OnThemeChanged()
    {
        // The base handler runs first, then the nine highlight brushes are recolored from the
        // theme, overwriting any colors loaded through Settings.
        base.OnThemeChanged();

        this.bestAskForeBrush.Color = Application.Instance.Themes.SelectedTheme.SellColor;
        this.emulatorBasedAskForeBrush.Color = Application.Instance.Themes.SelectedTheme.SellColor;

        this.emulatorBasedBidForeBrush.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
        this.bestBidForeBrush.Color = Application.Instance.Themes.SelectedTheme.BuyColor;

        this.executableTextForeBrush.Color = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
        this.nonExecutableForeBrush.Color = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;

        this.executableForeBrush.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
        this.primaryForeBrush.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
        this.emulatorBasedTextForeBrush.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
    }

    /// <summary>
    /// Releases all eleven brushes before the base class is disposed.
    /// </summary>
    public override void Dispose()
    {
        this.bestAskForeBrush?.Dispose();
        this.emulatorBasedAskForeBrush?.Dispose();
        this.nonExecutableForeBrush?.Dispose();
        this.executableForeBrush?.Dispose();
        this.emulatorBasedTextForeBrush?.Dispose();
        this.primaryForeBrush?.Dispose();
        this.locSecondaryTextBrush?.Dispose();
        this.executableTextForeBrush?.Dispose();
        this.emulatorBasedBidForeBrush?.Dispose();
        this.bestBidForeBrush?.Dispose();
        this.primaryTextBrush?.Dispose();
        base.Dispose();
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            // The base settings come first, and this column's color items are appended after them.
            var settings = base.Settings;

            var defaultColorsGroup = new SettingItemSeparatorGroup(string.Empty, 200);
            settings.Add(new SettingItemPairColor(ColumnHelper.DefaultColorsSettingName, new PairColor(this.primaryTextBrush.Color, this.locSecondaryTextBrush.Color, loc._(ColumnHelper.ForeColorText, null, ColumnHelper.ColumnSettingsGroup), loc._(ColumnHelper.BackColorText, null, ColumnHelper.ColumnSettingsGroup)), 30)
            {
                Text = loc._(ColumnHelper.DefaultColorsText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = defaultColorsGroup
            });

            var highlightGroup = new SettingItemSeparatorGroup(string.Empty, 400);
            // The six color items below are shown only while the highlight switcher's value is
            // true.
            var highlightRelation = new SettingItemRelationVisibility(ColumnHelper.HighlightLastTradeSettingName, new object[] { true });

            settings.Add(new SettingItemBooleanSwitcher(ColumnHelper.HighlightLastTradeSettingName, this.HighlightLastTrade, 30)
            {
                Text = loc._(ColumnHelper.HighlightLastTradeText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = highlightGroup
            });

            settings.Add(new SettingItemPairColor(ColumnHelper.NeutralTradeColorsSettingName, new PairColor(this.emulatorBasedTextForeBrush.Color, this.executableTextForeBrush.Color, loc._(ColumnHelper.ForeColorText, null, ColumnHelper.ColumnSettingsGroup), loc._(ColumnHelper.BackColorText, null, ColumnHelper.ColumnSettingsGroup)), 40)
            {
                Text = loc._(ColumnHelper.NeutralTradeColorsText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = highlightGroup,
                Relation = highlightRelation
            });

            settings.Add(new SettingItemColor(ColumnHelper.NeutralTradeBorderSettingName, this.nonExecutableForeBrush.Color, 50)
            {
                ColorText = loc._(ColumnHelper.BorderColorText, null, ColumnHelper.ColumnSettingsGroup),
                Text = loc._(ColumnHelper.NeutralTradeBorderText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = highlightGroup,
                Relation = highlightRelation
            });

            settings.Add(new SettingItemPairColor(ColumnHelper.UpTradeColorsSettingName, new PairColor(this.primaryForeBrush.Color, this.emulatorBasedBidForeBrush.Color, loc._(ColumnHelper.ForeColorText, null, ColumnHelper.ColumnSettingsGroup), loc._(ColumnHelper.BackColorText, null, ColumnHelper.ColumnSettingsGroup)), 60)
            {
                Text = loc._(ColumnHelper.UpTradeColorsText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = highlightGroup,
                Relation = highlightRelation
            });

            settings.Add(new SettingItemColor(ColumnHelper.UpTradeBorderSettingName, this.bestBidForeBrush.Color, 70)
            {
                ColorText = loc._(ColumnHelper.BorderColorText, null, ColumnHelper.ColumnSettingsGroup),
                Text = loc._(ColumnHelper.UpTradeBorderText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = highlightGroup,
                Relation = highlightRelation
            });

            settings.Add(new SettingItemPairColor(ColumnHelper.DownTradeColorsSettingName, new PairColor(this.executableForeBrush.Color, this.bestAskForeBrush.Color, loc._(ColumnHelper.ForeColorText, null, ColumnHelper.ColumnSettingsGroup), loc._(ColumnHelper.BackColorText, null, ColumnHelper.ColumnSettingsGroup)), 80)
            {
                Text = loc._(ColumnHelper.DownTradeColorsText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = highlightGroup,
                Relation = highlightRelation
            });

            settings.Add(new SettingItemColor(ColumnHelper.DownTradeBorderSettingName, this.emulatorBasedAskForeBrush.Color, 90)
            {
                ColorText = loc._(ColumnHelper.BorderColorText, null, ColumnHelper.ColumnSettingsGroup),
                Text = loc._(ColumnHelper.DownTradeBorderText, null, ColumnHelper.ColumnSettingsGroup),
                SeparatorGroup = highlightGroup,
                Relation = highlightRelation
            });

            return settings;
        }
        set
        {
            // Each key is applied only when it is present and holds the expected type. A missing
            // or mistyped key leaves that color as it was.
            var holder = new SettingsHolder(value);

            if (holder.TryGetValue(ColumnHelper.DefaultColorsSettingName, out var item) && item.Value is PairColor defaultColors)
            {
                // In the default pair, the first color is the text color and the second is the
                // back bar color.
                this.primaryTextBrush.Color = defaultColors.Color1;
                this.locSecondaryTextBrush.Color = defaultColors.Color2;
            }

            if (holder.TryGetValue(ColumnHelper.HighlightLastTradeSettingName, out item) && item.Value is bool highlight)
            {
                this.HighlightLastTrade = highlight;
            }

            if (holder.TryGetValue(ColumnHelper.NeutralTradeColorsSettingName, out item) && item.Value is PairColor neutralColors)
            {
                this.emulatorBasedTextForeBrush.Color = neutralColors.Color1;
                this.executableTextForeBrush.Color = neutralColors.Color2;
            }

            if (holder.TryGetValue(ColumnHelper.NeutralTradeBorderSettingName, out item) && item.Value is Color neutralBorder)
            {
                this.nonExecutableForeBrush.Color = neutralBorder;
            }

            if (holder.TryGetValue(ColumnHelper.UpTradeColorsSettingName, out item) && item.Value is PairColor upColors)
            {
                this.primaryForeBrush.Color = upColors.Color1;
                this.emulatorBasedBidForeBrush.Color = upColors.Color2;
            }

            if (holder.TryGetValue(ColumnHelper.UpTradeBorderSettingName, out item) && item.Value is Color upBorder)
            {
                this.bestBidForeBrush.Color = upBorder;
            }

            if (holder.TryGetValue(ColumnHelper.DownTradeColorsSettingName, out item) && item.Value is PairColor downColors)
            {
                this.executableForeBrush.Color = downColors.Color1;
                this.bestAskForeBrush.Color = downColors.Color2;
            }

            if (holder.TryGetValue(ColumnHelper.DownTradeBorderSettingName, out item) && item.Value is Color downBorder)
            {
                this.emulatorBasedAskForeBrush.Color = downBorder;
            }

            // The base settings are applied after this column's own keys.
            base.Settings = value;
        }
    }
}

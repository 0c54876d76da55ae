/*
 * Builds a market depth view from a header, a hidden top strip, thirteen columns (six per side,
 * mirrored around a fixed-width separator), a grid, a totals row, a scroll bar and a position-info
 * panel. Most of these pieces share one MDDataModel, so InitDataModel must run before
 * InitRenderers. Column widths are stored as fractions of the control width in 낒낻낫.
 * UpdateColumnSizes, OnColumnVisibilityChanged and ResizeColumn change those fractions, and
 * LayoutRenderers turns them into pixel rectangles placed left to right. Mouse moves set the
 * splitter cursor and the tooltip, and clicks inside the visible position-info panel are handled
 * by that panel alone.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Controls;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Platform.Renderers.LadderView.Model;
using PresentationLayer.Renderers.Chart;
using PresentationLayer.Renderers.LadderView;
using PresentationLayer.Renderers.LadderView.Model;
using PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer;
using PresentationLayer.Renderers.Scalper.Model;
using Plugins;
using BusinessLayer;
using 냣;
using 냤;
using 너;
using 넎;

/// <summary>
/// Represents a control that displays market depth information.
/// </summary>
public class MarketDepthControl : ScalperControlBase
{
    /// <summary>
    /// The minimum width a column can be resized to.
    /// </summary>
    private const int MinColumnWidth = 20;

    /// <summary>
    /// Header row height.
    /// </summary>
    private const int HeaderHeight = 24;

    /// <summary>
    /// Market depth header renderer.
    /// </summary>
    private LadderHeaderRenderer headerRenderer;
    /// <summary>
    /// Position info renderer.
    /// </summary>
    private PositionInfoRenderer positionInfoRenderer;
    /// <summary>
    /// Market depth data renderer.
    /// </summary>
    private LadderViewRendererGrid dataRenderer;

    /// <summary>
    /// Ticker renderer.
    /// </summary>
    private TotalsRowRenderer tickerRenderer;
    /// <summary>
    /// Ask side column.
    /// </summary>
    private ScalperColumns.ScalperSizeColumn askSizeColumn;
    /// <summary>
    /// Ask side column.
    /// </summary>
    private ScalperQuantityColumn askTotalColumn;
    /// <summary>
    /// Ask side bar column.
    /// </summary>
    private 냤넋 askBarColumn;
    /// <summary>
    /// Ask side column.
    /// </summary>
    private ScalperColumns.ScalperPriceColumn askPriceColumn;
    /// <summary>
    /// Ask side column.
    /// </summary>
    private 냤냰 askVolumeColumn;
    /// <summary>
    /// Ask side column.
    /// </summary>
    private 냤냍 askOrdersColumn;
    /// <summary>
    /// Bid side column.
    /// </summary>
    private ScalperColumns.ScalperSizeColumn bidSizeColumn;
    /// <summary>
    /// Bid side column.
    /// </summary>
    private ScalperQuantityColumn bidTotalColumn;
    /// <summary>
    /// Bid side bar column.
    /// </summary>
    private 냤넋 bidBarColumn;
    /// <summary>
    /// Bid side column.
    /// </summary>
    private ScalperColumns.ScalperPriceColumn bidPriceColumn;
    /// <summary>
    /// Bid side column.
    /// </summary>
    private 냤냰 bidVolumeColumn;
    /// <summary>
    /// Bid side column.
    /// </summary>
    private 냤냍 bidOrdersColumn;
    /// <summary>
    /// Fixed-width divider between the bid and ask columns.
    /// </summary>
    private ScalperSeparatorColumn centerSeparator;
    /// <summary>
    /// Renderer shown above the header, hidden by default.
    /// </summary>
    private DayRangeRenderer topRenderer;
    /// <summary>
    /// Columns in their display order.
    /// </summary>
    private readonly List<DOMColumns.DOMColumnBase> columnRenderers;
    /// <summary>
    /// Renderer placed at the right edge of the data area.
    /// </summary>
    private LadderScrollBarRenderer sideRenderer;
    /// <summary>
    /// The data model for the market depth data.
    /// </summary>
    private MDDataModel mdDataModel;

    /// <summary>
    /// Gets or sets a value indicating whether to display MD volume aggregated by price.
    /// </summary>
    public bool AggregateSizeByPrice
    {
        // Reads false and ignores writes until InitDataModel has created the model.
        get => mdDataModel?.AggregateSizeByPrice ?? false;
        set
        {
            if (mdDataModel != null)
            {
                mdDataModel.AggregateSizeByPrice = value;
            }
        }
    }

    /// <summary>
    /// Gets the position info display mode.
    /// </summary>
    public override PositionInfoDisplayMode PositionInfoDisplayMode => positionInfoRenderer.DisplayMode;

    /// <inheritdoc />
    public override Symbol Symbol
    {
        set
        {
            base.Symbol = value;
            // positionInfoRenderer stays null until InitRenderers creates it, so an earlier
            // assignment only reaches the base.
            if (positionInfoRenderer != null)
            {
                positionInfoRenderer.Instrument = value;
            }
        }
    }

    /// <inheritdoc />
    public override Account Account
    {
        set
        {
            // As with Symbol, an account set before InitRenderers runs is stored only in the base.
            base.Account = value;
            if (positionInfoRenderer != null)
            {
                positionInfoRenderer.Account = value;
            }
        }
    }

    /// <inheritdoc />
    public override bool AbbreviateVolumes
    {
        get => base.AbbreviateVolumes;
        set
        {
            // The bar and volume columns on both sides are updated without null checks, so this
            // setter relies on InitRenderers having created them.
            base.AbbreviateVolumes = value;
            bidBarColumn.낒낔냚 = value;
            askBarColumn.낒낔냚 = value;
            bidVolumeColumn.낒낔냧 = value;
            askVolumeColumn.낒낔냧 = value;
        }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="MarketDepthControl"/> class.
    /// </summary>
    /// <param name="window">The native window associated with the market depth control.</param>
    /// <param name="visualTradingController">The controller for visual trading.</param>
    /// <param name="formattedValueProvider">The provider for formatted values.</param>
    public MarketDepthControl(INativeWindow window, IGetOrderParameters visualTradingController, IFormattedValueProvider formattedValueProvider)
        : base(window, visualTradingController, formattedValueProvider)
    {
        columnRenderers = new List<DOMColumns.DOMColumnBase>();
    }

    /// <inheritdoc />
    protected override void UpdateColumnSorting()
    {
        // InitRenderers gives the columns ordering values 0 to 12 in list order. LayoutRenderers
        // places columns in the resulting list order, and the last entry is the one that absorbs
        // the leftover width.
        columnRenderers.Sort((a, b) => a.ColumnInternalOrdering.CompareTo(b.ColumnInternalOrdering));
    }

    /// <inheritdoc />
    protected override void InitDataModel()
    {
        mdDataModel = new MDDataModel();
        // The base class works through model, so both fields must refer to the same instance for
        // the columns and the base to see the same data.
        model = mdDataModel;
    }

    /// <inheritdoc />
    protected override void InitRenderers()
    {
        base.InitRenderers();

        positionInfoRenderer = new PositionInfoRenderer();
        // Showing or hiding the panel changes how tall the data area is, so it triggers a
        // relayout. Dispose removes this handler.
        positionInfoRenderer.VisabilityChanged += LayoutRenderers;

        Renderers.Add(headerRenderer = new LadderHeaderRenderer(GeneralSettings));
        headerRenderer.Click += OnHeaderChanged; // mdcontrol: the header's reorder event (Click)

        // Starts hidden, so LayoutRenderers gives it zero height and the header begins at the top
        // of the control.
        Renderers.Add(topRenderer = new DayRangeRenderer(GeneralSettings, model) { Visible = false });

        var columns = columnRenderers;

        // List order is the default left-to-right display order: bid columns, the separator, then
        // the ask columns mirrored. The bid bar total is near-aligned and the ask bar total is
        // far-aligned, so both align toward the outer edges.
        columns.AddRange(new DOMColumns.DOMColumnBase[]
        {
            bidOrdersColumn = new 냤냍(GeneralSettings, mdDataModel, ScalperDataItemType.Bid)
            {
                Name = g.qf.냘냯()
            },
            bidTotalColumn = new ScalperQuantityColumn(GeneralSettings, mdDataModel, ScalperDataItemType.Bid)
            {
                Name = g.qf.냘냬()
            },
            bidBarColumn = new 냤넋(GeneralSettings, mdDataModel, ScalperDataItemType.Bid)
            {
                Name = g.qf.냘납(),
                TotalAlignment = new StringFormat
                {
                    LineAlignment = StringAlignment.Center,
                    Alignment = StringAlignment.Near,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormatFlags.NoWrap
                }
            },
            bidSizeColumn = new ScalperColumns.ScalperSizeColumn(GeneralSettings, mdDataModel, ScalperDataItemType.Bid)
            {
                Name = g.qf.냘낷()
            },
            bidPriceColumn = new ScalperColumns.ScalperPriceColumn(GeneralSettings, mdDataModel, ScalperDataItemType.Bid)
            {
                Name = g.qf.냘냂()
            },
            bidVolumeColumn = new 냤냰(GeneralSettings, mdDataModel, ScalperDataItemType.Bid)
            {
                Name = g.qf.냘낤()
            },
            centerSeparator = new ScalperSeparatorColumn(GeneralSettings, mdDataModel)
            {
                Name = g.qf.낟넋(),
                Resizable = false,
                낒낻낖 = true
            },
            askVolumeColumn = new 냤냰(GeneralSettings, mdDataModel, ScalperDataItemType.Ask)
            {
                Name = g.qf.냘냭()
            },
            askPriceColumn = new ScalperColumns.ScalperPriceColumn(GeneralSettings, mdDataModel, ScalperDataItemType.Ask)
            {
                Name = g.qf.냘너()
            },
            askSizeColumn = new ScalperColumns.ScalperSizeColumn(GeneralSettings, mdDataModel, ScalperDataItemType.Ask)
            {
                Name = g.qf.냘난()
            },
            askBarColumn = new 냤넋(GeneralSettings, mdDataModel, ScalperDataItemType.Ask)
            {
                Name = g.qf.냘냣(),
                TotalAlignment = new StringFormat
                {
                    LineAlignment = StringAlignment.Center,
                    Alignment = StringAlignment.Far,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormatFlags.NoWrap
                }
            },
            askTotalColumn = new ScalperQuantityColumn(GeneralSettings, mdDataModel, ScalperDataItemType.Ask)
            {
                Name = g.qf.냘넎()
            },
            askOrdersColumn = new 냤냍(GeneralSettings, mdDataModel, ScalperDataItemType.Ask)
            {
                Name = g.qf.냘냤()
            }
        });

        // Default visibility is applied before the visibility handlers are subscribed below, so
        // these changes do not trigger OnColumnVisibilityChanged.
        InitColumns();

        Renderers.AddRange(columnRenderers);

        // LayoutRenderers stretches the last list entry to fill whatever width remains, so the
        // user cannot resize it directly.
        columnRenderers[columnRenderers.Count - 1].Resizable = false;

        int i = 0;
        foreach (var r in columnRenderers)
        {
            // These ordering values are what UpdateColumnSorting sorts by. Each column is also
            // wired to the resize and visibility handlers here.
            r.ColumnInternalOrdering = i++;
            r.ResizeRequested += OnColumnResizing;
            r.VisibilityChanged += OnColumnVisibilityChanged;
        }

        headerRenderer.낒날냤 = columnRenderers;
        headerRenderer.AllowSetColumnsVisibility = true;

        Renderers.Add(dataRenderer = new LadderViewRendererGrid(model) { 낒넑냂 = 너낸.낒냶낓 });
        dataRenderer.낒넑냬.AddRange(columnRenderers);
        Renderers.Add(tickerRenderer = new TotalsRowRenderer(GeneralSettings, model, columnRenderers));

        // Must come after the header receives the columns, because it counts visible columns from
        // the header's list.
        UpdateColumnSizes();

        Renderers.Add(sideRenderer = new LadderScrollBarRenderer(RedrawBuffer, mdDataModel));
    }

    /// <inheritdoc />
    protected override void LayoutRenderers()
    {
        base.LayoutRenderers();

        // The panel is pinned to the bottom. When hidden it keeps the same top but gets zero
        // height.
        positionInfoRenderer.ControlBounds = new Rectangle(0, Bounds.Height - positionInfoRenderer.Height, Bounds.Width + 1, positionInfoRenderer.Visible ? positionInfoRenderer.Height : 0);
        // The top strip takes 30 pixels only when visible, and the header is placed directly under
        // it.
        topRenderer.Rectangle = new Rectangle(0, 0, Bounds.Width, topRenderer.Visible ? 30 : 0);
        headerRenderer.Rectangle = new Rectangle(0, topRenderer.Rectangle.Bottom, Bounds.Width, HeaderHeight);
        // Only the width of 2 survives. The separator's 낒낻낖 flag makes the column loop below keep
        // its current pixel width, while its position is reassigned there.
        centerSeparator.Rectangle = new Rectangle(Bounds.Width / 2, 0, 2, Bounds.Height);
        dataRenderer.Rectangle = new Rectangle(0, headerRenderer.Rectangle.Bottom, Bounds.Width, positionInfoRenderer.ControlBounds.Top - headerRenderer.Rectangle.Bottom);

        // Running x offset for the columns. Example with width 400 and four visible flagged-off
        // columns at 0.25 each, plus a visible separator: bid total 0–100, bid bar 100–200,
        // separator 200–202, ask bar 202–302, ask total 302–402.
        var column = 0;
        // Columns extend to the control bottom when the panel is hidden; otherwise they stop at
        // the panel's top.
        var columnSetting = positionInfoRenderer.Visible ? positionInfoRenderer.ControlBounds.Top : Bounds.Height;
        model.Height = columnSetting - headerRenderer.Rectangle.Bottom;

        for (int i = 0; i < columnRenderers.Count; i++)
        {
            DOMColumns.DOMColumnBase column1 = columnRenderers[i];
            if (!column1.Visible)
            {
                // Hidden columns take no space and do not advance the x offset.
                continue;
            }

            // Every visible column except the last list entry gets its fraction of the control
            // width, truncated to whole pixels. The last entry takes whatever remains after the
            // preceding columns.
            var width = i != columnRenderers.Count - 1
                        ? (int)(column1.낒낻낫 * Bounds.Width)
                        : Bounds.Width - column;

            if (column1.낒낻낖)
            {
                width = column1.Rectangle.Width;
            }

            column1.Rectangle = new Rectangle(column, headerRenderer.Rectangle.Bottom, width, model.Height);
            column += width;
        }

        // The totals row sits just above the position panel. It sits at the very bottom when the
        // panel is hidden, since its height is then zero.
        tickerRenderer.Rectangle = new Rectangle(0, Bounds.Height - positionInfoRenderer.ControlBounds.Height - model.Tick_HeightPixel, Bounds.Width, model.Tick_HeightPixel);

        // The scroll bar spans the same vertical range as the columns, starting 8 pixels left of
        // the right edge.
        sideRenderer.Rectangle = new Rectangle(Bounds.Right - 4 - 4, headerRenderer.Rectangle.Bottom, 16, model.Height);
    }

    /// <inheritdoc />
    protected override void DrawBitmap(Graphics gr)
    {
        base.DrawBitmap(gr);

        // Drawn after the base output so the panel appears on top of the ladder.
        positionInfoRenderer?.Draw(gr);
    }

    /// <summary>
    /// Localizes the market depth settings as per the user's locale.
    /// </summary>
    public override void Localize()
    {
        base.Localize();

        positionInfoRenderer?.Localize();
        // Each column localizes its own captions after the base and the panel.
        columnRenderers.ForEach(a => a.Localize());
    }

    /// <inheritdoc />
    protected override void InstanceOnTimer1BackgrEvent()
    {
        // Position figures are refreshed before the base timer processing runs.
        positionInfoRenderer?.Recalculate();

        base.InstanceOnTimer1BackgrEvent();
    }

    /// <summary>
    /// Sets the initial visibility of the columns.
    /// </summary>
    private void InitColumns()
    {
        // By default only the total and bar columns are visible on each side. The orders, size,
        // price and volume columns start hidden.
        askOrdersColumn.Visible = false;

        askTotalColumn.Visible = true;
        askBarColumn.Visible = true;
        askSizeColumn.Visible = false;
        askPriceColumn.Visible = false;
        askVolumeColumn.Visible = false;

        bidOrdersColumn.Visible = false;
        bidTotalColumn.Visible = true;
        bidBarColumn.Visible = true;
        bidSizeColumn.Visible = false;
        bidPriceColumn.Visible = false;
        bidVolumeColumn.Visible = false;
    }

    /// <summary>
    /// Updates the widths of the columns.
    /// </summary>
    private void UpdateColumnSizes()
    {
        // Every column, hidden ones included, gets the same share of 1/n, where n counts the
        // visible columns without the 낒낻낖 flag. For example, four such columns get 0.25 each.
        var visibleColumns = headerRenderer.낒날냤.Count(c => c.Visible && !c.낒낻낖);
        double width = 1d / visibleColumns;

        foreach (var column in columnRenderers)
        {
            column.낒낻낫 = width;
        }
    }

    /// <summary>
    /// Relayouts the renderers when the header reports a change.
    /// </summary>
    private void OnHeaderChanged()
    {
        LayoutRenderers();
    }

    /// <summary>
    /// Applies a new width requested for a column.
    /// </summary>
    private void OnColumnResizing(ResizeResult a)
    {
        ResizeColumn(a.Column, a.NewWidth);
    }

    /// <inheritdoc />
    protected override void ProcessMouseMove(ScalperMouseNativeEventArgs e)
    {
        base.ProcessMouseMove(e);

        // The split cursor appears only when the pointer is over some column's resize border and
        // vertically within the header row. The scan stops at the first match.
        var splitterFound = false;

        foreach (var column in columnRenderers)
        {
            if (column.IsOnResizeBorder(e.Location.X))
            {
                if (e.Y >= headerRenderer.Rectangle.Top)
                {
                    if (e.Y <= headerRenderer.Rectangle.Bottom)
                    {
                        splitterFound = true;
                        break;
                    }
                }
            }
        }

        if (splitterFound)
        {
            NativeControl.CursorNative = TradingPlatform.PresentationLayer.Plugins.NativeCursors.VSplit;
        }
        else
        {
            NativeControl.CursorNative = TradingPlatform.PresentationLayer.Plugins.NativeCursors.Default;
        }

        // The first renderer in Renderers order that returns a non-empty tooltip wins. If none
        // does, the value from the last renderer is shown.
        var toolTip = string.Empty;
        foreach (var renderer in Renderers)
        {
            toolTip = renderer.GetToolTip(e.Location);
            if (!string.IsNullOrEmpty(toolTip))
            {
                break;
            }
        }

        NativeControl.ToolTip = toolTip;
    }

    /// <summary>
    /// Normalizes the widths of the visible columns after a column's visibility changed.
    /// </summary>
    private void OnColumnVisibilityChanged(ScalperRendererBase a)
    {
        // Sums the fractions of visible non-separator columns, then divides each visible column's
        // fraction by that sum so the non-separator shares add up to 1. Example: hiding one of
        // four 0.25 columns leaves a total of 0.75, and the other three become about 0.333 each.
        var totalWidth = 0d;

        for (var index = 0; index < columnRenderers.Count; index++)
        {
            if (columnRenderers[index].Visible && !columnRenderers[index].IsSeparator)
            {
                totalWidth += columnRenderers[index].낒낻낫;
            }
        }

        for (var index = 0; index < columnRenderers.Count; index++)
        {
            if (columnRenderers[index].Visible)
            {
                columnRenderers[index].낒낻낫 = columnRenderers[index].낒낻낫 / totalWidth;
            }
        }

        // Widths are applied first and then the buffer is redrawn, so the change shows
        // immediately.
        LayoutRenderers();
        RedrawBuffer();
    }

    /// <summary>
    /// Sets the width of a column and spreads the difference over the following columns.
    /// </summary>
    private void ResizeColumn(DOMColumns.DOMColumnBase a, int b)
    {
        // A resize request without a column is ignored.
        if (a == null)
        {
            return;
        }

        // The requested width is clamped to at least 20 pixels, or to the column's current width
        // when it is already narrower than that.
        var minimal = Math.Min(MinColumnWidth, a.Rectangle.Width);
        b = Math.Max(b, minimal);
        // Example with width 400: a column at 0.25 dragged to 60 pixels becomes 0.15, freeing
        // 0.10. If two following visible columns hold 0.25 each (total 0.5), each gains 0.10 ×
        // 0.25 / 0.5 = 0.05 and becomes 0.30.
        var ratio = (double)b / Bounds.Width;
        var index = columnRenderers.IndexOf(a) + 1;
        var widthRest = a.낒낻낫 - ratio;
        a.낒낻낫 = ratio;

        var totalWidthVisable = 0d;
        for (int i = index; i < columnRenderers.Count; i++)
        {
            if (columnRenderers[i].Visible)
            {
                totalWidthVisable += columnRenderers[i].낒낻낫;
            }
        }

        // When no visible column follows, the freed or taken width is not passed on to any other
        // column.
        if (totalWidthVisable > 0)
        {
            for (var i = index; i < columnRenderers.Count; i++)
            {
                columnRenderers[i].낒낻낫 += widthRest * (columnRenderers[i].낒낻낫 / totalWidthVisable);
            }
        }

        LayoutRenderers();
    }

    /// <inheritdoc />
    protected override void ProcessMouseDown(ScalperMouseNativeEventArgs e)
    {
        // A click inside the visible position panel is handled only by the panel; the base handler
        // is skipped.
        if (positionInfoRenderer != null
            && positionInfoRenderer.Visible
            && positionInfoRenderer.ControlBounds.Contains(e.Location))
        {
            positionInfoRenderer.ProcessMouseDown(e);
            return;
        }
        base.ProcessMouseDown(e);
    }

    /// <inheritdoc />
    protected override void ProcessMouseEnter(EventArgs e)
    {
        base.ProcessMouseEnter(e);
        // Entering the control shows the scroll bar.
        sideRenderer.ShowScroll(e);
    }

    /// <summary>
    /// Gets or sets market depth settings.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            IList<SettingItem> settings = base.Settings;
            // The panel's settings are nested as one group under the key from g.qf.냆낲(). The
            // setter reads them back under that same key.
            settings.Add(new SettingItemGroup(g.qf.냆낲(), positionInfoRenderer.Settings));
            return settings;
        }
        set
        {
            base.Settings = value;
            var mdPanelSettings = new SettingsHolder(value);
            // If the group is absent, the panel keeps its current settings.
            if (((Dictionary<string, SettingItem>)mdPanelSettings).TryGetValue(g.qf.냆낲(), out SettingItem settingItem))
            {
                positionInfoRenderer.Settings = (IList<SettingItem>)settingItem.Value;
            }
        }
    }

    /// <summary>
    /// Releases all resources used by this <see cref="MarketDepthControl"/>.
    /// </summary>
    public override void Dispose()
    {
        if (positionInfoRenderer != null)
        {
            // The relayout handler is detached before the panel is disposed.
            positionInfoRenderer.VisabilityChanged -= LayoutRenderers;
            positionInfoRenderer.Dispose();
        }

        base.Dispose();
    }

    /// <summary>
    /// This method is executed when the user's theme is updated.
    /// </summary>
    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        positionInfoRenderer?.ThemeChanged(true);
        // mdDataModel is used without a null check, so this expects InitDataModel to have run.
        mdDataModel.OnThemeChanged();
    }
}

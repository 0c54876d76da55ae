/*
 * Lays out and drives a depth-of-market ladder built from many side-by-side column renderers. The
 * columns cover order entry, size, count, money, liquidity changes, cumulative values, comments,
 * recent trades and volume analysis, and full-width bands above and below them hold a day map, a
 * position bar, a header and a total bar. InitDataModel creates the shared DOMDataModelBase, and
 * InitRenderers then builds every renderer against it, lists the columns in columnRenderers in
 * their default left-to-right order, and applies default visibility through the public properties.
 * Almost every visibility or split toggle runs UpdateWidth to rescale column widths, then
 * LayoutRenderers to stack the bands and place each visible column, then RedrawBuffer. Column
 * widths are fractions of the control width while AutoSizeColumns is on and pixel widths while it
 * is off, and the Settings property saves and restores all of these choices as named setting
 * items.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Layout;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer;
using TradingPlatform.PresentationLayer.Renderers.Scalper.ContextMenu;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.BalanceRenderers;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.OrderRenderers;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.VolumeMapRenderers;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Controls;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

/// <summary>
/// Most toggle properties below follow one pattern: they change a renderer's Visible flag, call
/// UpdateWidth so the auto-size fractions again sum to one over the visible columns, call
/// LayoutRenderers to recompute every rectangle, and call RedrawBuffer to repaint. The split
/// properties also show one group of columns and hide the other, so that either a bid/ask pair or a
/// single combined column is active at a time.
/// </summary>
public sealed class DOMControl :
    ScalperControlBase,
    IShowInSpread,
    너.너낵,
    IShowSpread,
    너.ICursorLocationProvider,
    IAutoSizeColumnsControl,
    ICollapsedSpreadControl,
    IAutoCenteringControl,
    IImpliedOrderBookControl
{
    #region Fields

    /// <summary>
    /// Smallest column width in pixels. In fixed mode LayoutRenderers and WidthChanged floor every
    /// column at this value, and in auto mode it becomes a relative floor of minWidth divided by
    /// the control width.
    /// </summary>
    private const int minWidth = 20;

    #region Renderers

    private DayMapRenderer dayMapRenderer;
    private ScalperHeaderRenderer tableHeaderRenderer;
    private BackgroundRenderer backgroundRenderer;
    /// <summary>
    /// bestBidRenderer and bestAskRenderer are the separate buy and sell order-entry columns used
    /// when SplitBuySellColumns is on, while fullBookRenderer is the single combined buy/sell
    /// column used when it is off. All three are refreshed together when the symbol, account or
    /// custom tick size changes.
    /// </summary>
    private OrderRenderer bestBidRenderer;
    private OrderRenderer bestAskRenderer;
    /// <summary>
    /// Size, count and money each come as a bid column, an ask column and a combined column. The
    /// bid and ask versions are tied to the matching side order renderer in InitRenderers, while
    /// the combined version is tied to the control itself.
    /// </summary>
    private SizeRenderer bidSizeRenderer;
    private SizeRenderer askSizeRenderer;
    private SizeRenderer sizeRenderer;
    private OrderRenderer fullBookRenderer;
    private CountRenderer countRenderer;
    private CountRenderer askCountRenderer;
    private CountRenderer bidCountRenderer;
    private MoneyRenderer askMoneyRenderer;
    private MoneyRenderer bidMoneyRenderer;
    private MoneyRenderer moneyRenderer;
    private PriceRenderer priceRenderer;
    private PositionInfoRenderer positionInfoRenderer;
    /// <summary>
    /// Center price line that is drawn over the ladder after the base bitmap. LayoutRenderers sets
    /// its bounds to the background rectangle, and its center price is recalculated on scrolling,
    /// on scale reset and on a custom tick size change.
    /// </summary>
    private 냣.DomCenterPriceLine scalperCenteringRenderer;
    private ImbalanceRenderer imbalanceRenderer;
    private ScalperTotalRenderer totalBarRenderer;
    private CumulativeSizeRenderer askCummulativeSizeRenderer;
    private CumulativeSizeRenderer bidCummulativeSizeRenderer;
    private CumulativeSizeRenderer cummulativeSizeRenderer;
    private CumulativeCountRenderer askCummulativeCountRenderer;
    private CumulativeCountRenderer bidCummulativeCountRenderer;
    private CumulativeCountRenderer cummulativeCountRenderer;
    private CumulativeMoneyRenderer askCummulativeMoneyRenderer;
    private CumulativeMoneyRenderer bidCummulativeMoneyRenderer;
    private CumulativeMoneyRenderer cummulativeMoneyRenderer;
    private ProfitLossRenderer profitLossRenderer;
    private VolumeAnalysisRenderer volumeAnalysisRenderer;
    /// <summary>
    /// The five volume analysis columns differ only in FieldType and UniqueID. They, together with
    /// the table renderer, are refreshed, reset, restored, localized and disposed as a group.
    /// </summary>
    private VolumeAnalysisRenderer volumeAnalysisRenderer2;
    private VolumeAnalysisRenderer volumeAnalysisRenderer3;
    private VolumeAnalysisRenderer volumeAnalysisRenderer4;
    private VolumeAnalysisRenderer volumeAnalysisRenderer5;
    private ScalperVolumeAnalysisRenderer volumeAnalysisTableRenderer;
    private RecentLastTradeSizeRenderer recentLastTradeSizeRenderer;
    private RecentTradeSizeRenderer recentBidTradeSizeRenderer;
    private RecentTradeSizeRenderer recentAskTradeSizeRenderer;
    private ScalperLiquidityChangesRenderer liquidityChangesRenderer;
    private ScalperLiquidityChangesRenderer bidLiquidityChangesRenderer;
    private ScalperLiquidityChangesRenderer askLiquidityChangesRenderer;
    private ScalperLiquidityChangesNumbersRenderer liquidityChangesNumbersRenderer;
    private ScalperLiquidityChangesNumbersRenderer bidLiquidityChangesNumbersRenderer;
    private ScalperLiquidityChangesNumbersRenderer askLiquidityChangesNumbersRenderer;
    private ScalperLiquidityCumulativeChangesRenderer cummulativeLiquidityChangesRenderer;
    private ScalperLiquidityCumulativeChangesRenderer bidCummulativeLiquidityChangesRenderer;
    private ScalperLiquidityCumulativeChangesRenderer askCummulativeLiquidityChangesRenderer;
    private OrderCommentRenderer scalperOrderCommentRenderer;
    private ExternalOrderCommentRenderer externalOrderCommentRenderer1;
    private ExternalOrderCommentRenderer externalOrderCommentRenderer2;
    private ExternalOrderCommentRenderer externalOrderCommentRenderer3;
    private ExternalOrderCommentRenderer externalOrderCommentRenderer4;
    private ExternalOrderCommentRenderer externalOrderCommentRenderer5;

    /// <summary>
    /// Created before the order renderers because each of them takes it in its constructor. It is
    /// added to Renderers later, and LayoutRenderers gives it the full trading rectangle.
    /// </summary>
    private SubOrdersRenderer subOrdersRenderer;
    private ScalperOrderTableRenderer orderTableRenderer;
    private CompactScalperBookTradeRenderer compactScalperBookTradeRenderer;
    private ScalperTradingRenderer scalperTradingRenderer;
    #endregion

    /// <summary>
    /// One labels object shared by every order renderer. The Settings setter edits its strings in
    /// place, so those renderers see the new labels without being rebuilt.
    /// </summary>
    private OrderTypeLabels orderTypeLabels;
    /// <summary>
    /// Set by the first LayoutRenderers call after ResetColumnWidths has spread the widths evenly.
    /// Until then UpdateWidth does nothing.
    /// </summary>
    private bool columnWidthsInitialized;
    /// <summary>
    /// Set in Populate. Until then UpdateWidth returns early, so the default visibility calls made
    /// in InitRenderers do not rescale widths.
    /// </summary>
    private bool initialized;
    /// <summary>
    /// Every ladder column in display order. Layout, width changes, header, background and total
    /// bar all walk this list, so its order is the left-to-right order on screen.
    /// </summary>
    private readonly List<ScalperColumnRendererBase> columnRenderers;
    /// <summary>
    /// Holds only the five external comment renderers. Their data is re-requested on symbol and
    /// tick size changes, and their VisibilityChanged handler is detached in Dispose.
    /// </summary>
    private readonly List<ScalperLabelRenderer> visabilityAbleRenderers;
    /// <summary>
    /// Renderers that read the liquidity changes cache. The cache is flagged as having active
    /// clients while any of them reports IsActiveCacheClient.
    /// </summary>
    private readonly List<IScalperCacheClientRenderer> liquidityClientRenderers;
    /// <summary>
    /// Renderers that read the recent cumulative levels cache. These are the recent trade size
    /// columns plus the price and last trade size renderers.
    /// </summary>
    private readonly List<IScalperCacheClientRenderer> recentCumulativeSizeClientRenderers;

    /// <summary>
    /// Backing value for InEditQuantityMode. When it is set, DrawBitmap paints the edit quantity
    /// overlay.
    /// </summary>
    private bool inEditQuantityMode;
    /// <summary>
    /// Backing values for the split properties. Each one records whether a bid/ask pair or its
    /// combined column is the active group.
    /// </summary>
    private bool splitSizeColumns;
    private bool splitMoneyColumns;
    private bool splitCountColumns;
    private bool splitCumulativeSizeColumns;
    private bool splitCumulativeCountColumns;
    private bool splitCumulativeMoneyColumns;
    private bool splitBuySellColumns;
    private bool splitLiquidityChangesColumns;
    private bool splitLiquidityChangesNumbersColumns;
    private bool splitCumulativeChangesColumns;

    /// <summary>
    /// Set on every mouse move and returned by AutoScrollDelay. It is int.MaxValue while the
    /// pointer is over a buy or sell column and 5 elsewhere.
    /// </summary>
    private int autoScrollDelay;
    /// <summary>
    /// Backing delegate for the OnLayoutRenderers event, invoked at the end of every
    /// LayoutRenderers call.
    /// </summary>
    private Action onResize;
    /// <summary>
    /// The same object as the base model field after InitDataModel. It is kept with its concrete
    /// type so members that exist only on DOMDataModelBase can be reached without a cast.
    /// </summary>
    private DOMDataModelBase dataModel;
    /// <summary>
    /// When true, each column's RelativeWidth is a fraction of Bounds.Width and the visible
    /// fractions sum to about one. When false, RelativeWidth holds a width in pixels. It starts as
    /// true in the constructor.
    /// </summary>
    private bool autoSizeColumns;
    private bool adjustPanelWidth;
    /// <summary>
    /// Filled by RefreshOrderTypes with the first limit and the first stop order type on the
    /// symbol's connection. Either may be null, and the OrderType property picks between them.
    /// </summary>
    private OrderType limitOrderType;
    private OrderType stopOrderType;

    /// <summary>
    /// The base setter runs first. RefreshOrderTypes then reads model.Symbol, so it must come after
    /// it.
    /// </summary>
    public override Symbol Symbol
    {
        set
        {
            base.Symbol = value;

            // The order renderers first take up the new account and symbol and then drop their
            // caches and reset their requests, so no stale orders from the previous symbol remain.
            bestBidRenderer.UpdateAccountSymbol();
            bestAskRenderer.UpdateAccountSymbol();
            fullBookRenderer.UpdateAccountSymbol();

            bestBidRenderer.ClearCachesAndResetRequest();
            bestAskRenderer.ClearCachesAndResetRequest();
            fullBookRenderer.ClearCachesAndResetRequest();
            // Only visible external comment columns re-request data now. Hidden ones request it
            // when they become visible, through CommentVisibilityChanged.
            foreach (var renderer in visabilityAbleRenderers)
            {
                if (renderer.Visible)
                {
                    renderer.RequestDataReset();
                }
            }
            scalperOrderCommentRenderer?.냣();
            if (positionInfoRenderer != null)
            {
                positionInfoRenderer.Instrument = value;
            }
            if (profitLossRenderer != null)
            {
                profitLossRenderer.CurrentSymbol = value;
            }
            // The volume analysis columns are localized again here, and
            // RequestRefreshVolumeAnalysisColumns at the end recalculates them for the new symbol.
            volumeAnalysisRenderer?.Localize();
            volumeAnalysisRenderer2?.Localize();
            volumeAnalysisRenderer3?.Localize();
            volumeAnalysisRenderer4?.Localize();
            volumeAnalysisRenderer5?.Localize();
            volumeAnalysisTableRenderer?.Localize();
            RefreshOrderTypes();
            RequestRefreshVolumeAnalysisColumns();
        }
    }

    /// <summary>
    /// Mirrors the Symbol setter for the order renderers, position bar and profit/loss column, but
    /// leaves the order types and volume analysis alone, since those depend only on the symbol.
    /// </summary>
    public override Account Account
    {
        set
        {
            base.Account = value;

            bestBidRenderer.UpdateAccountSymbol();
            bestAskRenderer.UpdateAccountSymbol();
            fullBookRenderer.UpdateAccountSymbol();

            bestBidRenderer.ClearCachesAndResetRequest();
            bestAskRenderer.ClearCachesAndResetRequest();
            fullBookRenderer.ClearCachesAndResetRequest();
            if (positionInfoRenderer != null)
            {
                positionInfoRenderer.Account = value;
            }
            if (profitLossRenderer != null)
            {
                profitLossRenderer.CurrentAccount = value;
            }
        }
    }

    /// <summary>
    /// Casts the base model, so it only works once InitDataModel has set model to a
    /// DOMDataModelBase.
    /// </summary>
    public TimeZone CurrentTimeZone => ((DOMDataModelBase)model).CurrentTimeZone;
    public override PositionInfoDisplayMode PositionInfoDisplayMode => positionInfoRenderer.DisplayMode;

    /// <summary>
    /// The setter does not call LayoutRenderers. Layout still runs because InitRenderers subscribes
    /// LayoutRenderers to the position bar's VisabilityChanged event.
    /// </summary>
    public bool ShowPositionBar
    {
        get => positionInfoRenderer.Visible;
        set
        {
            if (positionInfoRenderer.Visible != value)
            {
                positionInfoRenderer.Visible = value;
                RedrawBuffer();
            }
        }
    }

    /// <summary>
    /// Changing the header changes the vertical offset at which the columns start, so a layout pass
    /// is needed before the redraw. Setting the same value again does nothing.
    /// </summary>
    public bool ShowTableHeader
    {
        get => tableHeaderRenderer.Visible;
        set
        {
            if (tableHeaderRenderer.Visible != value)
            {
                tableHeaderRenderer.Visible = value;
                LayoutRenderers();
                RedrawBuffer();
            }
        }
    }

    /// <summary>
    /// The total bar takes Tick_HeightPixel from the bottom of the ladder, so turning it on or off
    /// changes the height of every column.
    /// </summary>
    public bool ShowTotalBar
    {
        get => totalBarRenderer.Visible;
        set
        {
            if (totalBarRenderer.Visible != value)
            {
                totalBarRenderer.Visible = value;
                LayoutRenderers();
                RedrawBuffer();
            }
        }
    }

    /// <summary>
    /// No change check here, so every assignment repaints. Only the overlay drawn in DrawBitmap
    /// depends on this value.
    /// </summary>
    public bool InEditQuantityMode
    {
        get => inEditQuantityMode;

        set
        {
            inEditQuantityMode = value;
            RedrawBuffer();
        }
    }

    public ScalperAutocenterDirection CenterDirection => ((DOMDataModelBase)model).CenterDirection;

    /// <summary>
    /// True shows the bid and ask size columns and hides the combined size column, and false does
    /// the reverse.
    /// </summary>
    public bool SplitSizeColumns
    {
        get => splitSizeColumns;
        set
        {
            splitSizeColumns = value;

            bidSizeRenderer.Visible = splitSizeColumns;
            askSizeRenderer.Visible = splitSizeColumns;

            sizeRenderer.Visible = !splitSizeColumns;

            // Hidden is set opposite to the group's active state, so the inactive group is marked
            // hidden as well as not visible.
            bidSizeRenderer.Hidden = askSizeRenderer.Hidden = !SplitSizeColumns;
            sizeRenderer.Hidden = SplitSizeColumns;

            // UpdateWidth comes before LayoutRenderers, so the columns are placed with fractions
            // already rescaled to the new set of visible columns.
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Same swap as SplitSizeColumns for the money columns: true activates bid and ask money, false
    /// activates the combined money column.
    /// </summary>
    public bool SplitMoneyColumns
    {
        get => splitMoneyColumns;
        set
        {
            splitMoneyColumns = value;

            bidMoneyRenderer.Visible = splitMoneyColumns;
            askMoneyRenderer.Visible = splitMoneyColumns;

            moneyRenderer.Visible = !splitMoneyColumns;

            bidMoneyRenderer.Hidden = askMoneyRenderer.Hidden = !SplitMoneyColumns;
            moneyRenderer.Hidden = SplitMoneyColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Same swap for the order count columns. The bid and ask count columns are active when true,
    /// and the combined count column when false.
    /// </summary>
    public bool SplitCountColumns
    {
        get => splitCountColumns;
        set
        {
            splitCountColumns = value;

            bidCountRenderer.Visible = splitCountColumns;
            askCountRenderer.Visible = splitCountColumns;

            countRenderer.Visible = !splitCountColumns;

            bidCountRenderer.Hidden = askCountRenderer.Hidden = !SplitCountColumns;
            countRenderer.Hidden = SplitCountColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Swap for the cumulative size columns. InitRenderers defaults it to false, so the combined
    /// cumulative size column is the active one at first.
    /// </summary>
    public bool SplitCumulativeSizeColumns
    {
        get => splitCumulativeSizeColumns;
        set
        {
            splitCumulativeSizeColumns = value;

            bidCummulativeSizeRenderer.Visible = splitCumulativeSizeColumns;
            askCummulativeSizeRenderer.Visible = splitCumulativeSizeColumns;

            cummulativeSizeRenderer.Visible = !splitCumulativeSizeColumns;

            bidCummulativeSizeRenderer.Hidden = askCummulativeSizeRenderer.Hidden = !splitCumulativeSizeColumns;
            cummulativeSizeRenderer.Hidden = splitCumulativeSizeColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }
    /// <summary>
    /// Swap for the cumulative count columns, between bid and ask cumulative count and the combined
    /// cumulative count.
    /// </summary>
    public bool SplitCumulativeCountColumns
    {
        get => splitCumulativeCountColumns;
        set
        {
            splitCumulativeCountColumns = value;

            bidCummulativeCountRenderer.Visible = splitCumulativeCountColumns;
            askCummulativeCountRenderer.Visible = splitCumulativeCountColumns;

            cummulativeCountRenderer.Visible = !splitCumulativeCountColumns;

            bidCummulativeCountRenderer.Hidden = askCummulativeCountRenderer.Hidden = !splitCumulativeCountColumns;
            cummulativeCountRenderer.Hidden = splitCumulativeCountColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }
    /// <summary>
    /// Swap for the cumulative money columns, between bid and ask cumulative money and the combined
    /// cumulative money.
    /// </summary>
    public bool SplitCumulativeMoneyColumns
    {
        get => splitCumulativeMoneyColumns;
        set
        {
            splitCumulativeMoneyColumns = value;

            bidCummulativeMoneyRenderer.Visible = splitCumulativeMoneyColumns;
            askCummulativeMoneyRenderer.Visible = splitCumulativeMoneyColumns;

            cummulativeMoneyRenderer.Visible = !splitCumulativeMoneyColumns;

            bidCummulativeMoneyRenderer.Hidden = askCummulativeMoneyRenderer.Hidden = !splitCumulativeMoneyColumns;
            cummulativeMoneyRenderer.Hidden = splitCumulativeMoneyColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Switches order entry between separate buy and sell columns and one combined column.
    /// ProcessMouseMove and ShowContextMenu test these renderers' rectangles, so those behaviours
    /// follow whichever columns are laid out.
    /// </summary>
    public bool SplitBuySellColumns
    {
        get => splitBuySellColumns;
        set
        {
            splitBuySellColumns = value;

            bestBidRenderer.Visible = splitBuySellColumns;
            bestAskRenderer.Visible = splitBuySellColumns;

            fullBookRenderer.Visible = !splitBuySellColumns;

            bestBidRenderer.Hidden = bestAskRenderer.Hidden = !splitBuySellColumns;
            fullBookRenderer.Hidden = splitBuySellColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Swap for the liquidity changes columns, between bid and ask changes and the combined total.
    /// </summary>
    public bool SplitLiquidityChangesColumns
    {
        get => splitLiquidityChangesColumns;
        set
        {
            splitLiquidityChangesColumns = value;

            bidLiquidityChangesRenderer.Visible = splitLiquidityChangesColumns;
            askLiquidityChangesRenderer.Visible = splitLiquidityChangesColumns;

            liquidityChangesRenderer.Visible = !splitLiquidityChangesColumns;

            bidLiquidityChangesRenderer.Hidden = askLiquidityChangesRenderer.Hidden = !splitLiquidityChangesColumns;
            liquidityChangesRenderer.Hidden = splitLiquidityChangesColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Toggles only the combined column and does not look at the split flag. The settings list
    /// hides this switch while the split is on.
    /// </summary>
    public bool ShowLiquidityChanges
    {
        get => liquidityChangesRenderer.Visible;
        set
        {
            liquidityChangesRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowBidLiquidityChanges
    {
        get => bidLiquidityChangesRenderer.Visible;
        set
        {
            bidLiquidityChangesRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowAskLiquidityChanges
    {
        get => askLiquidityChangesRenderer.Visible;
        set
        {
            askLiquidityChangesRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The comment renderers also raise VisibilityChanged, and CommentVisibilityChanged then
    /// requests fresh data for any that became visible.
    /// </summary>
    public bool ShowComments
    {
        get => scalperOrderCommentRenderer.Visible;
        set
        {
            scalperOrderCommentRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The five external comment properties are identical apart from the renderer they drive. All
    /// start hidden.
    /// </summary>
    public bool ShowExternalComments1
    {
        get => externalOrderCommentRenderer1.Visible;
        set
        {
            externalOrderCommentRenderer1.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowExternalComments2
    {
        get => externalOrderCommentRenderer2.Visible;
        set
        {
            externalOrderCommentRenderer2.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowExternalComments3
    {
        get => externalOrderCommentRenderer3.Visible;
        set
        {
            externalOrderCommentRenderer3.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowExternalComments4
    {
        get => externalOrderCommentRenderer4.Visible;
        set
        {
            externalOrderCommentRenderer4.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowExternalComments5
    {
        get => externalOrderCommentRenderer5.Visible;
        set
        {
            externalOrderCommentRenderer5.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The per-side and combined Show properties let one column of the active group be hidden on
    /// its own without changing the split flag.
    /// </summary>
    public bool ShowBidSize
    {
        get => bidSizeRenderer.Visible;
        set
        {
            bidSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowAskSize
    {
        get => askSizeRenderer.Visible;
        set
        {
            askSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowSize
    {
        get => sizeRenderer.Visible;
        set
        {
            sizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCount
    {
        get => countRenderer.Visible;
        set
        {
            countRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowBidCount
    {
        get => bidCountRenderer.Visible;
        set
        {
            bidCountRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowAskCount
    {
        get => askCountRenderer.Visible;
        set
        {
            askCountRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowMoney
    {
        get => moneyRenderer.Visible;
        set
        {
            moneyRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowBidMoney
    {
        get => bidMoneyRenderer.Visible;
        set
        {
            bidMoneyRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowAskMoney
    {
        get => askMoneyRenderer.Visible;
        set
        {
            askMoneyRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The price column's rectangle is also copied to the order table renderer in LayoutRenderers,
    /// so hiding it affects that renderer too.
    /// </summary>
    public bool ShowPrice
    {
        get => priceRenderer.Visible;
        set
        {
            priceRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// ShowBuy, ShowSell and ShowBuySell toggle single order columns. The settings list offers only
    /// the ones that match the current SplitBuySellColumns value.
    /// </summary>
    public bool ShowBuy
    {
        get => bestBidRenderer.Visible;
        set
        {
            bestBidRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowSell
    {
        get => bestAskRenderer.Visible;
        set
        {
            bestAskRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowBuySell
    {
        get => fullBookRenderer.Visible;
        set
        {
            fullBookRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Swap for the liquidity change count columns, between bid and ask counts and the combined
    /// count.
    /// </summary>
    public bool SplitLiquidityChangesNumbersColumns
    {
        get => splitLiquidityChangesNumbersColumns;
        set
        {
            splitLiquidityChangesNumbersColumns = value;

            bidLiquidityChangesNumbersRenderer.Visible = splitLiquidityChangesNumbersColumns;
            askLiquidityChangesNumbersRenderer.Visible = splitLiquidityChangesNumbersColumns;

            liquidityChangesNumbersRenderer.Visible = !splitLiquidityChangesNumbersColumns;

            bidLiquidityChangesNumbersRenderer.Hidden = askLiquidityChangesNumbersRenderer.Hidden = !splitLiquidityChangesNumbersColumns;
            liquidityChangesNumbersRenderer.Hidden = splitLiquidityChangesNumbersColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }
    public bool ShowLiquidityChangesNumbers
    {
        get => liquidityChangesNumbersRenderer.Visible;
        set
        {
            liquidityChangesNumbersRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowBidLiquidityChangesNumbers
    {
        get => bidLiquidityChangesNumbersRenderer.Visible;
        set
        {
            bidLiquidityChangesNumbersRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowAskLiquidityChangesNumbers
    {
        get => askLiquidityChangesNumbersRenderer.Visible;
        set
        {
            askLiquidityChangesNumbersRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Swap for the cumulative liquidity changes columns. InitRenderers sets the combined column's
    /// Hidden flag to true straight afterwards.
    /// </summary>
    public bool SplitCumulativeChangesColumns
    {
        get => splitCumulativeChangesColumns;
        set
        {
            splitCumulativeChangesColumns = value;

            bidCummulativeLiquidityChangesRenderer.Visible = splitCumulativeChangesColumns;
            askCummulativeLiquidityChangesRenderer.Visible = splitCumulativeChangesColumns;

            cummulativeLiquidityChangesRenderer.Visible = !splitCumulativeChangesColumns;

            bidCummulativeLiquidityChangesRenderer.Hidden = askCummulativeLiquidityChangesRenderer.Hidden = !splitCumulativeChangesColumns;
            cummulativeLiquidityChangesRenderer.Hidden = splitCumulativeChangesColumns;

            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }
    public bool ShowCumulativeChanges
    {
        get => cummulativeLiquidityChangesRenderer.Visible;
        set
        {
            cummulativeLiquidityChangesRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowBidCumulativeChanges
    {
        get => bidCummulativeLiquidityChangesRenderer.Visible;
        set
        {
            bidCummulativeLiquidityChangesRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowAskCumulativeChanges
    {
        get => askCummulativeLiquidityChangesRenderer.Visible;
        set
        {
            askCummulativeLiquidityChangesRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }
    /// <summary>
    /// The imbalance column is one of the few columns that InitRenderers turns on by default.
    /// </summary>
    public bool ShowImbalance
    {
        get => imbalanceRenderer.Visible;
        set
        {
            imbalanceRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }
    public bool ShowCumulativeSize
    {
        get => cummulativeSizeRenderer.Visible;
        set
        {
            cummulativeSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeBidSize
    {
        get => bidCummulativeSizeRenderer.Visible;
        set
        {
            bidCummulativeSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeAskSize
    {
        get => askCummulativeSizeRenderer.Visible;
        set
        {
            askCummulativeSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeCount
    {
        get => cummulativeCountRenderer.Visible;
        set
        {
            cummulativeCountRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeBidCount
    {
        get => bidCummulativeCountRenderer.Visible;
        set
        {
            bidCummulativeCountRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeAskCount
    {
        get => askCummulativeCountRenderer.Visible;
        set
        {
            askCummulativeCountRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeMoney
    {
        get => cummulativeMoneyRenderer.Visible;
        set
        {
            cummulativeMoneyRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeBidMoney
    {
        get => bidCummulativeMoneyRenderer.Visible;
        set
        {
            bidCummulativeMoneyRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowCumulativeAskMoney
    {
        get => askCummulativeMoneyRenderer.Visible;
        set
        {
            askCummulativeMoneyRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The profit/loss column gets its account and symbol from the Account and Symbol setters.
    /// </summary>
    public bool ShowProfitLoss
    {
        get => profitLossRenderer.Visible;
        set
        {
            profitLossRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The center line is not a column, so only a repaint is needed and widths and layout stay as
    /// they are.
    /// </summary>
    public bool ShowCenterLine
    {
        get => scalperCenteringRenderer.Visible;
        set
        {
            scalperCenteringRenderer.Visible = value;
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The recent trade size columns are clients of the recent cumulative levels cache. Their
    /// visibility therefore also affects whether that cache has active clients, through
    /// VisibilityChanged.
    /// </summary>
    public bool ShowRecentAskTradeSize
    {
        get => recentAskTradeSizeRenderer.Visible;
        set
        {
            recentAskTradeSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    public bool ShowRecentBidTradeSize
    {
        get => recentBidTradeSizeRenderer.Visible;
        set
        {
            recentBidTradeSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Besides the VisibilityChanged path, this renderer's OnVisibleChanged event is wired to
    /// RecentCumulativeSizeVisabilityChanged.
    /// </summary>
    public bool ShowRecentLastTradeSize
    {
        get => recentLastTradeSizeRenderer.Visible;
        set
        {
            recentLastTradeSizeRenderer.Visible = value;
            UpdateWidth();
            LayoutRenderers();
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The day map takes a 30 pixel band at the top, so toggling it moves every column down or up.
    /// Setting the same value again returns before any work is done.
    /// </summary>
    public bool DayMapVisible
    {
        get => dayMapRenderer.Visible;
        set
        {
            if (dayMapRenderer.Visible == value)
            {
                return;
            }

            dayMapRenderer.Visible = value;
            LayoutRenderers();
            RedrawBuffer();
            // Sets the base class's needUpdateLevel2 flag after the new layout is in place.
            needUpdateLevel2 = true;
        }
    }

    /// <summary>
    /// Only the price column's drawing changes, so a repaint without layout is enough.
    /// </summary>
    public bool DayHighLowVisible
    {
        get => priceRenderer.HighLowVisible;
        set
        {
            if (priceRenderer.HighLowVisible == value)
            {
                return;
            }

            priceRenderer.HighLowVisible = value;
            RedrawBuffer();
        }
    }

    public bool DayHighLowZoneVisible
    {
        get => priceRenderer.DayHighLowZoneVisible;
        set
        {
            if (priceRenderer.DayHighLowZoneVisible == value)
            {
                return;
            }

            priceRenderer.DayHighLowZoneVisible = value;
            RedrawBuffer();
        }
    }
    /// <summary>
    /// Controls the order hint renderer that InitRenderers adds last. Only a repaint is needed.
    /// </summary>
    public bool ShowNewOrderTradingToolTip
    {
        get => scalperTradingRenderer.Visible;
        set
        {
            if (scalperTradingRenderer.Visible == value)
            {
                return;
            }

            scalperTradingRenderer.Visible = value;
            RedrawBuffer();
        }
    }

    /// <summary>
    /// Read by the base control, and updated by ProcessMouseMove according to where the pointer is.
    /// </summary>
    protected override int AutoScrollDelay => autoScrollDelay;
    /// <summary>
    /// Pixel sum of the visible column rectangles from the last layout pass. In auto mode this
    /// equals Bounds.Width, because the last column takes the remainder.
    /// </summary>
    public int TotalColumnsWidth => columnRenderers.Where(r => r.Visible).Sum(r => r.Rectangle.Width);

    /// <summary>
    /// Reads false before the data model exists, and a set before then is ignored. Setting it also
    /// raises needUpdateLevel2.
    /// </summary>
    public bool CollapseSpread
    {
        get => dataModel?.CollapseSpread ?? false;
        set
        {
            if (model == null)
            {
                return;
            }

            dataModel.CollapseSpread = value;
            needUpdateLevel2 = true;
        }
    }

    /// <summary>
    /// Adds and removes go straight to the data model's event, so subscribing requires
    /// InitDataModel to have run already.
    /// </summary>
    public event Action CollapseSpreadChanged
    {
        add => dataModel.CollapseSpreadChanged += value;
        remove => dataModel.CollapseSpreadChanged -= value;
    }

    /// <summary>
    /// Reads NoCentering until the model exists, and a set before then is dropped.
    /// </summary>
    public AutoCenteringMode AutoCenteringMode
    {
        get => dataModel?.AutoCenteringMode ?? AutoCenteringMode.NoCentering;
        set
        {
            if (model == null)
            {
                return;
            }

            dataModel.AutoCenteringMode = value;
        }
    }

    /// <summary>
    /// Reads the enum default until the model exists, and a set before then is dropped.
    /// </summary>
    public ImplicitOrderBookType BookType
    {
        get => dataModel?.BookType ?? default;
        set
        {
            if (model == null)
            {
                return;
            }

            dataModel.BookType = value;
        }
    }

    /// <summary>
    /// Forwards to the data model's event, so subscribing requires that the model already exist.
    /// </summary>
    public event Action BookTypeChanged
    {
        add => dataModel.BookTypeChanged += value;
        remove => dataModel.BookTypeChanged -= value;
    }

    /// <summary>
    /// Custom accessors that combine or remove a handler on the onResize delegate without a lock.
    /// </summary>
    public event Action OnLayoutRenderers
    {
        add
        {
            var initialValue = onResize;
            Action newValue;
            do
            {
                // The loop builds the new delegate from the last value read, and CompareExchange
                // stores it only if onResize still holds that value. If another thread changed it
                // in between, the loop retries with the fresh value, so no concurrent add or
                // remove is lost.
                newValue = (Action)Delegate.Combine(initialValue, value);
            } while (initialValue != (initialValue = Interlocked.CompareExchange(ref onResize, newValue, initialValue)));
        }
        remove
        {
            var initialValue = onResize;
            Action newValue;
            do
            {
                newValue = (Action)Delegate.Remove(initialValue, value);
            } while (initialValue != (initialValue = Interlocked.CompareExchange(ref onResize, newValue, initialValue)));
        }
    }

    /// <summary>
    /// False until the data model exists.
    /// </summary>
    public bool SupportImpliedBook => dataModel?.SupportImpliedBook ?? false;

    /// <summary>
    /// These two events also forward to the data model. AutocenterBehaviourChanged maps to the
    /// model's AutoCenteringModeChanged event.
    /// </summary>
    public event Action AutocenterChanged
    {
        add => dataModel.AutocenterChanged += value;
        remove => dataModel.AutocenterChanged -= value;
    }

    public event Action AutocenterBehaviourChanged
    {
        add => dataModel.AutoCenteringModeChanged += value;
        remove => dataModel.AutoCenteringModeChanged -= value;
    }

    /// <summary>
    /// Returns the price under the mouse from the first column that reports one, checked in a fixed
    /// order: ask size, bid size, ask count, bid count, count, ask money, bid money, money. A
    /// column that is not hovered reports NaN. For example, with only the bid count column hovered
    /// at 101.25, the first three checks see NaN and 101.25 is returned.
    /// </summary>
    public double MouseOnPrice
    {
        get
        {
            double mouseClickedPrice = askSizeRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            mouseClickedPrice = bidSizeRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            mouseClickedPrice = askCountRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            mouseClickedPrice = bidCountRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            mouseClickedPrice = countRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            mouseClickedPrice = askMoneyRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            mouseClickedPrice = bidMoneyRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            mouseClickedPrice = moneyRenderer.MouseOnPrice;
            if (!double.IsNaN(mouseClickedPrice))
            {
                return mouseClickedPrice;
            }
            // The combined size column is the last fallback, and its value is returned as is. NaN
            // therefore means no column has the mouse.
            mouseClickedPrice = sizeRenderer.MouseOnPrice;
            return mouseClickedPrice;
        }
    }

    /// <summary>
    /// Returns null unless both a symbol and an account are set. Otherwise it returns one entry per
    /// open position that IsSupported accepts, which may be an empty list.
    /// </summary>
    public IList<PositionPriceInfo> PositionsPrices
    {
        get
        {
            if (model.Symbol == null)
            {
                return null;
            }

            if (model.Account == null)
            {
                return null;
            }

            var positions = Core.Instance.Positions.Where(IsSupported);

            var result = new List<PositionPriceInfo>();

            foreach (var position in positions)
            {
                // The open price is rounded to the symbol's tick, or to the data model's custom
                // tick size, so the marker lands on a ladder row.
                var price = model.Symbol.RoundPriceToTickSize(position.OpenPrice, dataModel.CustomTickSize);
                result.Add(new PositionPriceInfo(price, position.Side));
            }

            return result;
        }
    }

    /// <summary>
    /// Checks the columns in the same order as MouseOnPrice, so the pen always comes from the same
    /// column that supplied the hovered price, with the combined size column as the fallback.
    /// </summary>
    public Pen NewOrderRectanglePen
    {
        get
        {
            if (!double.IsNaN(askSizeRenderer.MouseOnPrice))
            {
                return askSizeRenderer.NewOrderRectanglePen;
            }
            if (!double.IsNaN(bidSizeRenderer.MouseOnPrice))
            {
                return bidSizeRenderer.NewOrderRectanglePen;
            }
            if (!double.IsNaN(askCountRenderer.MouseOnPrice))
            {
                return askCountRenderer.NewOrderRectanglePen;
            }
            if (!double.IsNaN(bidCountRenderer.MouseOnPrice))
            {
                return bidCountRenderer.NewOrderRectanglePen;
            }
            if (!double.IsNaN(countRenderer.MouseOnPrice))
            {
                return countRenderer.NewOrderRectanglePen;
            }
            if (!double.IsNaN(askMoneyRenderer.MouseOnPrice))
            {
                return askMoneyRenderer.NewOrderRectanglePen;
            }
            if (!double.IsNaN(bidMoneyRenderer.MouseOnPrice))
            {
                return bidMoneyRenderer.NewOrderRectanglePen;
            }
            if (!double.IsNaN(moneyRenderer.MouseOnPrice))
            {
                return moneyRenderer.NewOrderRectanglePen;
            }
            return sizeRenderer.NewOrderRectanglePen;
        }
    }

    /// <summary>
    /// ReduceOnlyMode and MarkPriceMode are stored only on the data model, so they need
    /// InitDataModel to have run.
    /// </summary>
    public bool ReduceOnlyMode
    {
        get => dataModel.ReduceOnlyMode;

        set => dataModel.ReduceOnlyMode = value;
    }

    public bool MarkPriceMode
    {
        get => dataModel.MarkPriceMode;

        set => dataModel.MarkPriceMode = value;
    }

    /// <summary>
    /// Switching modes converts every column's RelativeWidth between pixels and fractions of
    /// Bounds.Width, hidden columns included, and then lays the columns out again.
    /// </summary>
    public bool AutoSizeColumns
    {
        get => autoSizeColumns;
        set
        {
            if (autoSizeColumns == value)
            {
                return;
            }

            autoSizeColumns = value;

            // Before the control has a size there is nothing to convert against, so only the flag
            // changes.
            if (Bounds == Rectangle.Empty)
            {
                return;
            }

            if (autoSizeColumns)
            {
                // For example, at a width of 400 the floor is 20/400 = 0.05, and a 100 pixel
                // column becomes 0.25. UpdateWidth then rescales the visible fractions so that
                // they sum to one.
                var minimalRelativeWidth = (double)minWidth / Bounds.Width;

                foreach (var renderer in columnRenderers)
                {
                    renderer.RelativeWidth = Math.Max(minimalRelativeWidth, renderer.RelativeWidth / Bounds.Width);
                }

                UpdateWidth();
            }
            else
            {
                // Fractions go back to pixels. For example, 0.25 at a width of 400 becomes 100,
                // and LayoutRenderers then floors each width at minWidth.
                foreach (var renderer in columnRenderers)
                {
                    renderer.RelativeWidth *= Bounds.Width;
                }
            }

            LayoutRenderers();
        }
    }

    /// <summary>
    /// Stored and followed by a layout pass. The settings list ties this option to auto-fit being
    /// off.
    /// </summary>
    public bool AdjustPanelWidth
    {
        get => adjustPanelWidth;
        set
        {
            if (adjustPanelWidth == value)
            {
                return;
            }

            adjustPanelWidth = value;
            LayoutRenderers();
        }
    }

    /// <summary>
    /// NaN until the data model exists.
    /// </summary>
    public double VWAPValue => dataModel?.VwapValue ?? double.NaN;

    /// <summary>
    /// Creates only the lists and the order type labels. The data model and renderers are built
    /// later by the base through InitDataModel and InitRenderers, which use these lists.
    /// </summary>
    public DOMControl(INativeWindow window, IGetOrderParameters visualTradingController, IFormattedValueProvider formattedValueProvider) : base(window, visualTradingController, formattedValueProvider)
    {
        columnRenderers = new List<ScalperColumnRendererBase>();
        visabilityAbleRenderers = new List<ScalperLabelRenderer>();
        liquidityClientRenderers = new List<IScalperCacheClientRenderer>();
        recentCumulativeSizeClientRenderers = new List<IScalperCacheClientRenderer>();
        autoSizeColumns = true;
        orderTypeLabels = new OrderTypeLabels();
        NativeControl.CacheModifierKeysOnDraw = true;
        GeneralSettings.AllowAlternativeColoring = true;
    }

    /// <summary>
    /// When trading enability changes, widths are rescaled and the control repainted. No layout
    /// pass is run here.
    /// </summary>
    public override void UpdateTradingEnability()
    {
        base.UpdateTradingEnability();
        UpdateWidth();
        RedrawBuffer();
    }

    /// <summary>
    /// Setting initialized lets UpdateWidth work from now on. The call that follows rescales the
    /// evenly spread initial fractions to the final set of visible columns before the layout pass.
    /// </summary>
    public override void Populate()
    {
        base.Populate();
        initialized = true;
        UpdateWidth();
        LayoutRenderers();
        RequestRefreshVolumeAnalysisColumns();
    }

    /// <summary>
    /// Reorders the shared column list by DisplayOrder. Layout, header and background all read this
    /// list, so the new order shows up on the next layout pass.
    /// </summary>
    protected override void UpdateColumnSorting()
    {
        columnRenderers.Sort(static (a, b) => a.DisplayOrder.CompareTo(b.DisplayOrder));
    }

    /// <summary>
    /// model and dataModel end up as the same object. Base code uses model, and this class uses
    /// dataModel for members that exist only on DOMDataModelBase.
    /// </summary>
    protected override void InitDataModel()
    {
        dataModel = new DOMDataModelBase(this);
        model = dataModel;

        // Filter, session, time zone and delta calculation changes all cause the volume analysis
        // columns to be recalculated.
        dataModel.FilteredVolumeChanged += RequestRefreshVolumeAnalysisColumns;
        dataModel.SessionChanged += RequestRefreshVolumeAnalysisColumns;
        dataModel.TimeZoneChanged += RequestRefreshVolumeAnalysisColumns;
        dataModel.DeltaCalculationTypeChanged += RequestRefreshVolumeAnalysisColumns;
        // A custom tick size change resets the order renderers, volume analysis, external comments
        // and center line through ResetVWAP.
        dataModel.CustomTickSizeChanged += ResetVWAP;
        dataModel.AutocenterChanged += ResetLastPriceAutoscale;
        dataModel.NeedCentering += ResetScale;
    }

    /// <summary>
    /// The construction order matters. Sub-orders and the side order renderers are created first
    /// because other renderers take them as constructor arguments, and the column list,
    /// subscriptions and default visibility all need every renderer to exist.
    /// </summary>
    protected override void InitRenderers()
    {
        base.InitRenderers();

        // The position bar and the center line are not put in Renderers. DrawBitmap, the mouse
        // handlers, Localize and Dispose handle them directly.
        positionInfoRenderer = new PositionInfoRenderer();
        scalperCenteringRenderer = new 냣.DomCenterPriceLine(dataModel);

        // Showing or hiding the position bar changes the vertical bands, so it triggers a layout
        // pass.
        positionInfoRenderer.VisabilityChanged += LayoutRenderers;

        subOrdersRenderer = new SubOrdersRenderer(GeneralSettings, model);

        Renderers.Add(dayMapRenderer = new DayMapRenderer(GeneralSettings, model) { Name = strings.g_volumeMap });

        // Each order renderer gets a callback that repaints the control, plus the shared
        // sub-orders renderer and labels.
        Renderers.Add(fullBookRenderer = new BrushRenderer(GeneralSettings, dataModel, visualTradingController, subOrdersRenderer, NativeControl, () => RedrawBuffer(), orderTypeLabels) { Name = strings.g_buySell });
        Renderers.Add(bestBidRenderer = new SideBrushRenderer(GeneralSettings, dataModel, Side.Buy, visualTradingController, subOrdersRenderer, NativeControl, () => RedrawBuffer(), orderTypeLabels) { Name = strings.g_buy });
        // The ask order renderer is created here, but it is added to Renderers only after all the
        // other columns.
        bestAskRenderer = new SideBrushRenderer(GeneralSettings, dataModel, Side.Sell, visualTradingController, subOrdersRenderer, NativeControl, () => RedrawBuffer(), orderTypeLabels) { Name = strings.g_sell };

        Renderers.Add(priceRenderer = new PriceRenderer(GeneralSettings, model, NativeControl, this, this) { Name = strings.g_price });

        Renderers.Add(sizeRenderer = new SizeRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, this, Window) { Name = strings.g_size });
        // The bid columns are tied to bestBidRenderer and aligned right, with sum quantity format
        // and best-ask highlighting turned off. The ask columns are tied to bestAskRenderer with
        // best-bid highlighting turned off. The combined size, count and money columns are tied to
        // the control.
        Renderers.Add(bidSizeRenderer = new SizeRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, bestBidRenderer, Window) { Name = strings.g_bid, DataType = Quantity.Bid, ContentAligment = NativeAlignment.Right, QuantityFormat = QuantityFormat.Sum, IsSupportedHighlightingBestAsk = false });
        Renderers.Add(askSizeRenderer = new SizeRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, bestAskRenderer, Window) { Name = strings.g_ask, DataType = Quantity.Ask, IsSupportedHighlightingBestBid = false });

        Renderers.Add(countRenderer = new CountRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, this, Window) { Name = strings.g_count });
        Renderers.Add(bidCountRenderer = new CountRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, bestBidRenderer, Window) { Name = strings.g_bidCount, DataType = Quantity.Bid, ContentAligment = NativeAlignment.Right, QuantityFormat = QuantityFormat.Sum, IsSupportedHighlightingBestAsk = false });
        Renderers.Add(askCountRenderer = new CountRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, bestAskRenderer, Window) { Name = strings.g_askCount, DataType = Quantity.Ask, IsSupportedHighlightingBestBid = false });

        Renderers.Add(moneyRenderer = new MoneyRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, this, Window) { Name = strings.g_money });
        Renderers.Add(bidMoneyRenderer = new MoneyRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, bestBidRenderer, Window) { Name = strings.g_bidMoney, DataType = Quantity.Bid, ContentAligment = NativeAlignment.Right, QuantityFormat = QuantityFormat.Sum, IsSupportedHighlightingBestAsk = false });
        Renderers.Add(askMoneyRenderer = new MoneyRenderer(GeneralSettings, dataModel, NativeControl, visualTradingController, this, bestAskRenderer, Window) { Name = strings.g_askMoney, DataType = Quantity.Ask, IsSupportedHighlightingBestBid = false });

        // All nine liquidity change renderers share the data model's LiquidityChangesCache and
        // differ only in DataType: BidAsk, Bid or Ask.
        Renderers.Add(liquidityChangesRenderer = new ScalperLiquidityChangesRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_totalBookChanges, DataType = ScalperLiquidityChangesDataType.BidAsk });
        Renderers.Add(bidLiquidityChangesRenderer = new ScalperLiquidityChangesRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_bidBookChanges, DataType = ScalperLiquidityChangesDataType.Bid, ContentAligment = NativeAlignment.Right });
        Renderers.Add(askLiquidityChangesRenderer = new ScalperLiquidityChangesRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_askBookChanges, DataType = ScalperLiquidityChangesDataType.Ask });

        Renderers.Add(liquidityChangesNumbersRenderer = new ScalperLiquidityChangesNumbersRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_totalBookChangesNumbers, DataType = ScalperLiquidityChangesDataType.BidAsk });
        Renderers.Add(bidLiquidityChangesNumbersRenderer = new ScalperLiquidityChangesNumbersRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_bidBookChangesNumbers, DataType = ScalperLiquidityChangesDataType.Bid, ContentAligment = NativeAlignment.Right });
        Renderers.Add(askLiquidityChangesNumbersRenderer = new ScalperLiquidityChangesNumbersRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_askBookChangesNumbers, DataType = ScalperLiquidityChangesDataType.Ask });

        Renderers.Add(cummulativeLiquidityChangesRenderer = new ScalperLiquidityCumulativeChangesRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_cumBookChanges, DataType = ScalperLiquidityChangesDataType.BidAsk });
        Renderers.Add(bidCummulativeLiquidityChangesRenderer = new ScalperLiquidityCumulativeChangesRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_bidCumBookChanges, DataType = ScalperLiquidityChangesDataType.Bid, ContentAligment = NativeAlignment.Right });
        Renderers.Add(askCummulativeLiquidityChangesRenderer = new ScalperLiquidityCumulativeChangesRenderer(GeneralSettings, model, dataModel.LiquidityChangesCache, NativeControl) { Name = strings.g_askCumBookChanges, DataType = ScalperLiquidityChangesDataType.Ask });

        Renderers.Add(scalperOrderCommentRenderer = new OrderCommentRenderer(GeneralSettings, dataModel, model, NativeControl) { Name = strings.g_orderComment });
        // These columns start hidden. The imbalance column and the order comment column do not set
        // Visible here, and the defaults applied at the end of this method decide them.
        Renderers.Add(externalOrderCommentRenderer1 = new ExternalOrderCommentRenderer(GeneralSettings, dataModel, model, NativeControl) { Name = strings.g_externalComment1, Visible = false });
        Renderers.Add(externalOrderCommentRenderer2 = new ExternalOrderCommentRenderer(GeneralSettings, dataModel, model, NativeControl) { Name = strings.g_externalComment2, Visible = false });
        Renderers.Add(externalOrderCommentRenderer3 = new ExternalOrderCommentRenderer(GeneralSettings, dataModel, model, NativeControl) { Name = strings.g_externalComment3, Visible = false });
        Renderers.Add(externalOrderCommentRenderer4 = new ExternalOrderCommentRenderer(GeneralSettings, dataModel, model, NativeControl) { Name = strings.g_externalComment4, Visible = false });
        Renderers.Add(externalOrderCommentRenderer5 = new ExternalOrderCommentRenderer(GeneralSettings, dataModel, model, NativeControl) { Name = strings.g_externalComment5, Visible = false });
        Renderers.Add(recentLastTradeSizeRenderer = new RecentLastTradeSizeRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_recentLastTradeSize, Visible = false });
        Renderers.Add(recentBidTradeSizeRenderer = new RecentBidTradeSizeRenderer(GeneralSettings, model, true, NativeControl) { Name = strings.g_recentBidTradeSize, Visible = false });
        Renderers.Add(recentAskTradeSizeRenderer = new RecentAskTradeSizeRenderer(GeneralSettings, model, true, NativeControl) { Name = strings.g_recentAskTradeSize, Visible = false });
        Renderers.Add(imbalanceRenderer = new ImbalanceRenderer(GeneralSettings, dataModel, NativeControl) { Name = strings.g_pressure, DataType = Quantity.Best });
        Renderers.Add(cummulativeSizeRenderer = new CumulativeSizeRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_cumSize, Visible = false, DataType = Quantity.Best });
        Renderers.Add(bidCummulativeSizeRenderer = new CumulativeSizeRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_bidCumSize, Visible = false, DataType = Quantity.Bid, IsSupportedHighlightingBestAsk = false });
        Renderers.Add(askCummulativeSizeRenderer = new CumulativeSizeRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_askCumSize, Visible = false, DataType = Quantity.Ask, IsSupportedHighlightingBestBid = false });
        Renderers.Add(cummulativeCountRenderer = new CumulativeCountRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_cumCount, Visible = false, DataType = Quantity.Best });
        Renderers.Add(bidCummulativeCountRenderer = new CumulativeCountRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_bidCumCount, Visible = false, DataType = Quantity.Bid, IsSupportedHighlightingBestAsk = false });
        Renderers.Add(askCummulativeCountRenderer = new CumulativeCountRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_askCumCount, Visible = false, DataType = Quantity.Ask, IsSupportedHighlightingBestBid = false });
        Renderers.Add(cummulativeMoneyRenderer = new CumulativeMoneyRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_cumMoney, Visible = false, DataType = Quantity.Best });
        Renderers.Add(bidCummulativeMoneyRenderer = new CumulativeMoneyRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_bidCumMoney, Visible = false, DataType = Quantity.Bid, IsSupportedHighlightingBestAsk = false });
        Renderers.Add(askCummulativeMoneyRenderer = new CumulativeMoneyRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_askCumMoney, Visible = false, DataType = Quantity.Ask, IsSupportedHighlightingBestBid = false });
        Renderers.Add(profitLossRenderer = new ProfitLossRenderer(GeneralSettings, model, NativeControl) { Name = strings.g_pnl, Visible = false });
        // The five volume analysis columns cover different fields, and the table renderer shares
        // UniqueID 1 with the first column.
        Renderers.Add(volumeAnalysisRenderer = new VolumeAnalysisRenderer(GeneralSettings, dataModel, NativeControl) { Name = strings.g_volumeAnalysis1, FieldType = VolumeAnalysisField.Ask, UniqueID = 1, Visible = false });
        Renderers.Add(volumeAnalysisRenderer2 = new VolumeAnalysisRenderer(GeneralSettings, dataModel, NativeControl) { Name = strings.g_volumeAnalysis2, FieldType = default, UniqueID = 2, Visible = false });
        Renderers.Add(volumeAnalysisRenderer3 = new VolumeAnalysisRenderer(GeneralSettings, dataModel, NativeControl) { Name = strings.g_volumeAnalysis3, FieldType = VolumeAnalysisField.Delta, UniqueID = 3, Visible = false });
        Renderers.Add(volumeAnalysisRenderer4 = new VolumeAnalysisRenderer(GeneralSettings, dataModel, NativeControl) { Name = strings.g_volumeAnalysis4, FieldType = VolumeAnalysisField.Bid, UniqueID = 4, Visible = false });
        Renderers.Add(volumeAnalysisRenderer5 = new VolumeAnalysisRenderer(GeneralSettings, dataModel, NativeControl) { Name = strings.g_volumeAnalysis5, FieldType = VolumeAnalysisField.Delta_bid_ask, UniqueID = 5, Visible = false });
        Renderers.Add(volumeAnalysisTableRenderer = new ScalperVolumeAnalysisRenderer(GeneralSettings, dataModel, VolumeAnalysisField.Ask, NativeControl) { Name = strings.g_volumeAnalysisTable, UniqueID = 1, Visible = false });

        // Added here, after all the other columns.
        Renderers.Add(bestAskRenderer);

        // Each comment renderer requests fresh data when it becomes visible.
        scalperOrderCommentRenderer.VisibilityChanged += CommentVisibilityChanged;
        externalOrderCommentRenderer1.VisibilityChanged += CommentVisibilityChanged;
        externalOrderCommentRenderer2.VisibilityChanged += CommentVisibilityChanged;
        externalOrderCommentRenderer3.VisibilityChanged += CommentVisibilityChanged;
        externalOrderCommentRenderer4.VisibilityChanged += CommentVisibilityChanged;
        externalOrderCommentRenderer5.VisibilityChanged += CommentVisibilityChanged;

        // The recent bid and ask trade size renderers both feed back through
        // ResetRecentCumulativeSizeColumns, for both their provider reset and their data provider
        // subscription.
        recentBidTradeSizeRenderer.SubscribeProviderReset(ResetRecentCumulativeSizeColumns);
        recentBidTradeSizeRenderer.SubscribeDataProvider(ResetRecentCumulativeSizeColumns);
        // Each liquidity changes renderer resets only its own kind of data and side in the shared
        // cache, through one of the nine small wrappers at the end of the class.
        liquidityChangesRenderer.SubscribeProviderReset(ResetLiquidityChangesBidAsk);
        bidLiquidityChangesRenderer.SubscribeProviderReset(ResetLiquidityChangesBid);
        askLiquidityChangesRenderer.SubscribeProviderReset(ResetLiquidityChangesAsk);
        liquidityChangesNumbersRenderer.SubscribeProviderReset(ResetLiquidityChangesNumberBidAsk);
        bidLiquidityChangesNumbersRenderer.SubscribeProviderReset(ResetLiquidityChangesNumberBid);
        askLiquidityChangesNumbersRenderer.SubscribeProviderReset(ResetLiquidityChangesNumberAsk);
        cummulativeLiquidityChangesRenderer.SubscribeProviderReset(ResetLiquidityChangesCummulativeBidAsk);
        bidCummulativeLiquidityChangesRenderer.SubscribeProviderReset(ResetLiquidityChangesCummulativeBid);
        askCummulativeLiquidityChangesRenderer.SubscribeProviderReset(ResetLiquidityChangesCummulativeAsk);
        recentAskTradeSizeRenderer.SubscribeProviderReset(ResetRecentCumulativeSizeColumns);
        recentAskTradeSizeRenderer.SubscribeDataProvider(ResetRecentCumulativeSizeColumns);

        // A price update resets the scale, and a price tick re-evaluates whether the recent
        // cumulative levels cache still has active clients.
        priceRenderer.PriceUpdated += ResetScale;
        priceRenderer.PriceTicked += RecentCumulativeSizeVisabilityChanged;
        recentLastTradeSizeRenderer.OnVisibleChanged += RecentCumulativeSizeVisabilityChanged;

        // The default left-to-right column order: order entry and bid columns, the price, the
        // combined and ask columns, then the optional analysis columns. The index in this array
        // becomes each column's default DisplayOrder.
        columnRenderers.AddRange(new ScalperColumnRendererBase[]
        {
            fullBookRenderer, bestBidRenderer,
            bidCountRenderer, bidSizeRenderer, bidMoneyRenderer,
            priceRenderer,
            sizeRenderer, countRenderer, moneyRenderer,
            askSizeRenderer, askCountRenderer, askMoneyRenderer,
            bestAskRenderer,
            bidLiquidityChangesRenderer, liquidityChangesRenderer, askLiquidityChangesRenderer,
            bidLiquidityChangesNumbersRenderer, liquidityChangesNumbersRenderer, askLiquidityChangesNumbersRenderer,
            scalperOrderCommentRenderer,
            externalOrderCommentRenderer1, externalOrderCommentRenderer2, externalOrderCommentRenderer3, externalOrderCommentRenderer4, externalOrderCommentRenderer5,
            recentLastTradeSizeRenderer, recentBidTradeSizeRenderer, recentAskTradeSizeRenderer,
            cummulativeSizeRenderer, bidCummulativeSizeRenderer, askCummulativeSizeRenderer,
            cummulativeCountRenderer, bidCummulativeCountRenderer, askCummulativeCountRenderer,
            cummulativeMoneyRenderer, bidCummulativeMoneyRenderer, askCummulativeMoneyRenderer,
            imbalanceRenderer,
            profitLossRenderer,
            volumeAnalysisRenderer, volumeAnalysisRenderer2, volumeAnalysisRenderer3, volumeAnalysisRenderer4, volumeAnalysisRenderer5, volumeAnalysisTableRenderer,
        });

        // Only the external comment columns are put in this list.
        visabilityAbleRenderers.AddRange(new ScalperLabelRenderer[]
        {
            externalOrderCommentRenderer1, externalOrderCommentRenderer2, externalOrderCommentRenderer3, externalOrderCommentRenderer4, externalOrderCommentRenderer5,
        });

        // Liquidity cache clients are picked from the column list by type. Recent cumulative
        // clients are picked the same way and then get the price and last trade size renderers
        // added.
        liquidityClientRenderers.AddRange(columnRenderers.OfType<ScalperLiquidityChangesRendererBase>().Cast<IScalperCacheClientRenderer>());

        recentCumulativeSizeClientRenderers.AddRange(columnRenderers.OfType<RecentCumulativeSizeRenderer>().Cast<IScalperCacheClientRenderer>());
        recentCumulativeSizeClientRenderers.Add(priceRenderer);
        recentCumulativeSizeClientRenderers.Add(recentLastTradeSizeRenderer);

        // Every column receives its index as DisplayOrder, the width-change and visibility
        // handlers, the screen point converter, and a reference to this control for auto-size
        // queries.
        var defualtDisplayOrder = 0;
        foreach (var columnRenderer in columnRenderers)
        {
            // default display order
            columnRenderer.DisplayOrder = defualtDisplayOrder++;
            columnRenderer.SubscribeOnResize(WidthChanged);
            columnRenderer.VisibilityChanged += VisibilityChanged;
            columnRenderer.PointToScreenConverter = NativeControl;
            columnRenderer.SupportAutoSizeColumns = this;
        }

        // Each side order renderer takes the other as its owner renderer.
        bestBidRenderer.OwnerRenderer = bestAskRenderer;
        bestAskRenderer.OwnerRenderer = bestBidRenderer;

        // The total bar, background and header are given the same columnRenderers list, so they
        // follow every later sort or visibility change without being set up again.
        Renderers.Add(totalBarRenderer = new ScalperTotalRenderer(GeneralSettings, model, columnRenderers));

        Renderers.Add(backgroundRenderer = new BackgroundRenderer(model) { ColumnRenderers = columnRenderers });

        // The header lets users toggle columns, and its columns-changed notification runs a layout
        // pass.
        Renderers.Add(tableHeaderRenderer = new ScalperHeaderRenderer(GeneralSettings) { Name = strings.g_columns, AllowSetColumnsVisibility = true, ColumnRenderers = columnRenderers, UseSettingsFromColumn = true });
        tableHeaderRenderer.SubscribeOnColumnsChanged(TableHeaderRenderer_Visibilitychanged);

        Renderers.Add(subOrdersRenderer);

        Renderers.Add(orderTableRenderer = new ScalperOrderTableRenderer(model));

        Renderers.Add(compactScalperBookTradeRenderer = new CompactScalperBookTradeRenderer(GeneralSettings, dataModel, NativeControl));

        Renderers.Add(scalperTradingRenderer = new ScalperTradingRenderer(this, this, visualTradingController, this));

        // The defaults go through the public setters, so each call also runs the usual layout
        // steps. UpdateWidth stays idle until Populate, and the first layout pass spreads the
        // widths evenly over the columns visible at that time.
        DayMapVisible = false;

        // The split flags are applied before the Show flags, because each split setter resets the
        // visibility of its whole group and the Show flags that follow must not be overwritten.
        SplitSizeColumns = true;
        SplitCountColumns = true;
        SplitMoneyColumns = true;
        SplitCumulativeSizeColumns = false;
        SplitCumulativeCountColumns = false;
        SplitCumulativeMoneyColumns = false;
        SplitBuySellColumns = true;
        SplitLiquidityChangesColumns = false;
        SplitLiquidityChangesNumbersColumns = false;

        ShowAskCount = false;
        ShowBidCount = false;
        ShowAskMoney = false;
        ShowBidMoney = false;
        ShowImbalance = true;
        ShowCumulativeSize = false;
        ShowCumulativeBidSize = false;
        ShowCumulativeAskSize = false;
        ShowCumulativeCount = false;
        ShowCumulativeBidCount = false;
        ShowCumulativeAskCount = false;
        ShowCumulativeMoney = false;
        ShowCumulativeBidMoney = false;
        ShowCumulativeAskMoney = false;
        ShowComments = false;
        ShowExternalComments1 = false;
        ShowExternalComments2 = false;
        ShowExternalComments3 = false;
        ShowExternalComments4 = false;
        ShowExternalComments5 = false;
        ShowRecentLastTradeSize = false;
        ShowRecentAskTradeSize = false;
        ShowRecentBidTradeSize = false;
        ShowLiquidityChanges = false;
        ShowLiquidityChangesNumbers = false;
        SplitCumulativeChangesColumns = false;
        ShowCumulativeChanges = false;
        // Marks the combined cumulative liquidity changes column hidden, although the split setter
        // just above left it unhidden.
        cummulativeLiquidityChangesRenderer.Hidden = true;
        ShowNewOrderTradingToolTip = true;
    }

    /// <summary>
    /// Only a renderer that has just become visible asks for fresh data. Becoming hidden does
    /// nothing here.
    /// </summary>
    private void CommentVisibilityChanged(ScalperRendererBase r)
    {
        if (r is ScalperLabelRenderer resettableRenderer && resettableRenderer.Visible)
        {
            resettableRenderer.RequestDataReset();
        }
    }

    /// <summary>
    /// All cache reset helpers do nothing while the data model is missing.
    /// </summary>
    public void ResetRecentCumulativeSizeColumns(RecentCumulativeLevelType levelTypes)
    {
        dataModel?.RecentCumulativeLevelsCache.ResetCache(levelTypes);
    }

    /// <summary>
    /// The three flag positions choose which part of the liquidity cache is reset. The plain
    /// changes reset sets only the third flag, the number-of-changes reset only the second, and the
    /// cumulative reset only the first, each limited to the given side.
    /// </summary>
    public void ResetLiquidityChanges(ScalperLiquidityChangesDataType levelTypes)
    {
        dataModel?.LiquidityChangesCache.ResetCache(false, false, true, levelTypes);
    }

    public void ResetLiquidityNumberOfChanges(ScalperLiquidityChangesDataType levelTypes)
    {
        dataModel?.LiquidityChangesCache.ResetCache(false, true, false, levelTypes);
    }

    private void ResetCummulativeLiquidityChanges(ScalperLiquidityChangesDataType levelTypes)
    {
        dataModel?.LiquidityChangesCache.ResetCache(true, false, false, levelTypes);
    }

    /// <summary>
    /// Called for every column's visibility change. It recomputes HasActiveClients only for the
    /// cache the renderer belongs to, so each cache is marked active exactly while at least one of
    /// its clients reports IsActiveCacheClient. Widths, layout and repaint follow.
    /// </summary>
    private void VisibilityChanged(ScalperRendererBase r)
    {
        if (r is IScalperCacheClientRenderer client)
        {
            if (liquidityClientRenderers.Contains(client))
            {
                dataModel.LiquidityChangesCache.HasActiveClients = liquidityClientRenderers.Any(l => l.IsActiveCacheClient);
            }

            if (recentCumulativeSizeClientRenderers.Contains(client))
            {
                dataModel.RecentCumulativeLevelsCache.HasActiveClients = recentCumulativeSizeClientRenderers.Any(l => l.IsActiveCacheClient);
            }
        }
        UpdateWidth();
        LayoutRenderers();
        RedrawBuffer();
    }

    /// <summary>
    /// Unpacks the column update event and passes it to the overload that recalculates widths.
    /// </summary>
    private void WidthChanged(ScalperColumnUpdate e)
    {
        WidthChanged(e.Column, e.NewWidth);
    }

    /// <summary>
    /// Header column changes only affect placement, so a layout pass is enough.
    /// </summary>
    private void TableHeaderRenderer_Visibilitychanged()
    {
        LayoutRenderers();
    }

    /// <summary>
    /// Run on price ticks and on last trade size visibility changes. It re-evaluates the cache flag
    /// in the same way as VisibilityChanged.
    /// </summary>
    private void RecentCumulativeSizeVisabilityChanged()
    {
        dataModel.RecentCumulativeLevelsCache.HasActiveClients = recentCumulativeSizeClientRenderers.Any(l => l.IsActiveCacheClient);
    }

    /// <summary>
    /// Detaches the handlers this control attached in InitRenderers and InitDataModel, disposes the
    /// position bar, center line, data model and volume analysis renderers, and then disposes the
    /// base.
    /// </summary>
    public override void Dispose()
    {
        foreach (var renderer in columnRenderers)
        {
            renderer.DetachFromWidthChanged(WidthChanged);
        }

        positionInfoRenderer.VisabilityChanged -= LayoutRenderers;

        if (recentBidTradeSizeRenderer != null)
        {
            recentBidTradeSizeRenderer.DetachProviderReset(ResetRecentCumulativeSizeColumns);
            recentBidTradeSizeRenderer.DetachDataProvider(ResetRecentCumulativeSizeColumns);
        }

        if (recentAskTradeSizeRenderer != null)
        {
            recentAskTradeSizeRenderer.DetachProviderReset(ResetRecentCumulativeSizeColumns);
            recentAskTradeSizeRenderer.DetachDataProvider(ResetRecentCumulativeSizeColumns);
        }

        if (recentLastTradeSizeRenderer != null)
        {
            recentLastTradeSizeRenderer.OnVisibleChanged -= RecentCumulativeSizeVisabilityChanged;
        }

        positionInfoRenderer?.Dispose();
        scalperCenteringRenderer?.Dispose();

        // Only NeedCentering is detached from the data model before the model itself is disposed.
        if (dataModel != null)
        {
            dataModel.NeedCentering -= ResetScale;
            dataModel?.Dispose();
        }

        if (priceRenderer != null)
        {
            priceRenderer.PriceUpdated -= ResetScale;
            priceRenderer.PriceTicked -= RecentCumulativeSizeVisabilityChanged;
        }

        if (visabilityAbleRenderers != null)
        {
            foreach (var visabilityAbleRenderer in visabilityAbleRenderers)
            {
                if (visabilityAbleRenderer != null)
                    visabilityAbleRenderer.VisibilityChanged -= CommentVisibilityChanged;
            }
        }

        volumeAnalysisRenderer?.Dispose();
        volumeAnalysisRenderer2?.Dispose();
        volumeAnalysisRenderer3?.Dispose();
        volumeAnalysisRenderer4?.Dispose();
        volumeAnalysisRenderer5?.Dispose();
        volumeAnalysisTableRenderer?.Dispose();
        base.Dispose();
    }

    /// <summary>
    /// The position bar is localized separately because it is not in Renderers.
    /// </summary>
    public override void Localize()
    {
        base.Localize();
        positionInfoRenderer?.Localize();
        Renderers?.ForEach(r => r.Localize());
    }

    /// <summary>
    /// Places the bands from the top down and from the bottom up, gives the columns the height left
    /// between them, lays the visible columns out from left to right, and finally copies the
    /// trading area to the overlay renderers and raises OnLayoutRenderers.
    /// </summary>
    protected override void LayoutRenderers()
    {
        base.LayoutRenderers();
        var verticalOffset = 0;
        // Top bands are stacked in this order: day map (30 pixels), position bar when placed at
        // the top, header (24 pixels). verticalOffset is where the columns start.
        if (dayMapRenderer.Visible)
        {
            dayMapRenderer.Rectangle = new Rectangle(0, verticalOffset, Bounds.Width, 30);
            verticalOffset += dayMapRenderer.Rectangle.Height;
        }

        // The position bar's bounds are set with a height of 30, but the offset grows by the
        // renderer's own Height.
        if (positionInfoRenderer.Visible && positionInfoRenderer.PlacementMode == PositionInfoPlacementMode.Top)
        {
            positionInfoRenderer.ControlBounds = new Rectangle(0, verticalOffset, Bounds.Width, 30);
            verticalOffset += positionInfoRenderer.Height;
        }

        if (tableHeaderRenderer.Visible)
        {
            tableHeaderRenderer.Rectangle = new Rectangle(0, verticalOffset, Bounds.Width, 24);
            verticalOffset += tableHeaderRenderer.Rectangle.Height;
        }

        // Bottom bands are cut from the full height: first the position bar when placed at the
        // bottom, then the total bar, which is one tick row high.
        var totalHeight = Bounds.Height;

        if (positionInfoRenderer.Visible && positionInfoRenderer.PlacementMode == PositionInfoPlacementMode.Bottom)
        {
            totalHeight -= positionInfoRenderer.Height;
            positionInfoRenderer.ControlBounds = new Rectangle(0, totalHeight, Bounds.Width, 30);
        }

        if (totalBarRenderer.Visible)
        {
            totalHeight -= model.Tick_HeightPixel;
            totalBarRenderer.Rectangle = new Rectangle(0, totalHeight, Bounds.Width, model.Tick_HeightPixel);
        }

        // Clamped at zero, so a control too short for its bands gives the columns zero height
        // instead of a negative one.
        var renderersHeight = Math.Max(totalHeight - verticalOffset, 0);

        backgroundRenderer.Rectangle = new Rectangle(0, verticalOffset, Bounds.Width, renderersHeight);
        scalperCenteringRenderer.ControlBounds = backgroundRenderer.Rectangle;

        // The first layout pass spreads the widths evenly. Later passes keep whatever widths
        // UpdateWidth and WidthChanged have produced.
        if (!columnWidthsInitialized)
        {
            ResetColumnWidths();
            columnWidthsInitialized = true;
        }

        // Invisible columns get no rectangle in this pass and keep their previous one.
        var visibleRenderers = columnRenderers
            .Where(r => r.Visible)
            .ToArray();

        var lastVisibleRenderer = visibleRenderers.LastOrDefault();

        // In auto mode every visible column except the last gets its fraction times the width,
        // truncated to whole pixels, and the last column takes what remains. For example, at a
        // width of 301 with three columns of 1/3 each, the widths are 100, 100 and 101, so the
        // columns always fill the control.
        if (autoSizeColumns)
        {
            var left = 0;
            var scalperRectangle = Rectangle.Empty;
            // The array holds every visible column except the last one.
            var otherRenderers = visibleRenderers.Except(new[] { lastVisibleRenderer }).ToArray();
            for (var i = 0; i < otherRenderers.Length; i++)
            {
                var columnRenderer = otherRenderers[i];
                var width = (int)(columnRenderer.RelativeWidth * Bounds.Width);
                columnRenderer.Rectangle = new Rectangle(left, verticalOffset, width, renderersHeight);
                if (i == 0)
                {
                    scalperRectangle = columnRenderer.Rectangle;
                }
                else
                {
                    scalperRectangle.Width += width;
                }
                left += width;
            }

            // The remainder goes to the last column, which absorbs both the truncation and any
            // rounding drift in the fractions.
            if (lastVisibleRenderer != null)
            {
                lastVisibleRenderer.Rectangle = new Rectangle(left, verticalOffset, Bounds.Width - left, renderersHeight);
                scalperRectangle.Width += lastVisibleRenderer.Rectangle.Width;
            }

            model.ScalperRectangle = scalperRectangle;
        }
        else
        {
            // In fixed mode RelativeWidth is read as pixels, floored at minWidth. The columns may
            // then be narrower or wider than the control.
            var left = 0;
            var scalperRectangle = Rectangle.Empty;
            for (var i = 0; i < visibleRenderers.Length; i++)
            {
                var columnRenderer = visibleRenderers[i];
                var width = Math.Max((int)columnRenderer.RelativeWidth, minWidth);
                columnRenderer.Rectangle = new Rectangle(left, verticalOffset, width, renderersHeight);
                if (i == 0)
                {
                    scalperRectangle = columnRenderer.Rectangle;
                }
                else
                {
                    scalperRectangle.Width += width;
                }
                left += width;
            }

            model.ScalperRectangle = scalperRectangle;
        }

        // Exactly one visible column, the rightmost, is flagged as the last one.
        foreach (var renderer in visibleRenderers)
        {
            renderer.IsLastVisibleColumn = ReferenceEquals(renderer, lastVisibleRenderer);
        }


        // The model's height is the column area, without the top and bottom bands.
        model.Height = renderersHeight;

        // The order hint and sub-orders renderers cover the full column area, across every column.
        var tradingRectangle = new Rectangle(Bounds.Left, verticalOffset, Bounds.Width, renderersHeight);
        scalperTradingRenderer.Rectangle = tradingRectangle;
        subOrdersRenderer.Rectangle = tradingRectangle;

        // The order table renderer is placed over the price column.
        orderTableRenderer.Rectangle = priceRenderer.Rectangle;

        compactScalperBookTradeRenderer.Rectangle = Bounds;

        // Subscribers are notified after every rectangle has been assigned.
        onResize?.Invoke();
    }

    /// <summary>
    /// Re-applies the current widths with a layout pass and does not change them.
    /// </summary>
    public void ApplyColumnSizes()
    {
        LayoutRenderers();
    }

    /// <summary>
    /// Hidden columns are skipped. Each visible column fits its own width to its content, and the
    /// layout pass then places them with the new widths.
    /// </summary>
    public void FitAllColumnsWidth()
    {
        foreach (var renderer in columnRenderers)
        {
            if (!renderer.Visible)
            {
                continue;
            }

            renderer.FitContentWidth();
        }

        LayoutRenderers();
    }

    /// <summary>
    /// Resets volume analysis.
    /// </summary>
    public void ResetVolumeAnalysis()
    {
        // Only visible columns are reset. The table renderer clears its cache instead of resetting
        // an analysis.
        if (volumeAnalysisRenderer.Visible)
        {
            volumeAnalysisRenderer?.ResetVolumeAnalysis();
        }
        if (volumeAnalysisRenderer2.Visible)
        {
            volumeAnalysisRenderer2?.ResetVolumeAnalysis();
        }
        if (volumeAnalysisRenderer3.Visible)
        {
            volumeAnalysisRenderer3?.ResetVolumeAnalysis();
        }
        if (volumeAnalysisRenderer4.Visible)
        {
            volumeAnalysisRenderer4?.ResetVolumeAnalysis();
        }
        if (volumeAnalysisRenderer5.Visible)
        {
            volumeAnalysisRenderer5?.ResetVolumeAnalysis();
        }
        if (volumeAnalysisTableRenderer?.Visible ?? false)
        {
            volumeAnalysisTableRenderer?.ResetCache();
        }
    }

    /// <summary>
    /// Restores volume analysis.
    /// </summary>
    public void RestoreVolumeAnalysis()
    {
        // Only visible columns restore from their cache, and the table renderer restores its
        // cached values.
        if (volumeAnalysisRenderer.Visible)
        {
            volumeAnalysisRenderer?.RestoreAnalysisFromCache();
        }
        if (volumeAnalysisRenderer2.Visible)
        {
            volumeAnalysisRenderer2?.RestoreAnalysisFromCache();
        }
        if (volumeAnalysisRenderer3.Visible)
        {
            volumeAnalysisRenderer3?.RestoreAnalysisFromCache();
        }
        if (volumeAnalysisRenderer4.Visible)
        {
            volumeAnalysisRenderer4?.RestoreAnalysisFromCache();
        }
        if (volumeAnalysisRenderer5.Visible)
        {
            volumeAnalysisRenderer5?.RestoreAnalysisFromCache();
        }
        if (volumeAnalysisTableRenderer?.Visible ?? false)
        {
            volumeAnalysisTableRenderer?.RestoreCachedValues();
        }
    }

    /// <summary>
    /// Rescales the fractions so the visible ones sum to one. It does nothing before the first
    /// layout pass, before Populate, or in fixed mode.
    /// </summary>
    private void UpdateWidth()
    {
        if (!columnWidthsInitialized)
        {
            return;
        }

        if (!initialized)
        {
            return;
        }

        if (!autoSizeColumns)
        {
            return;
        }

        // Hidden columns are divided too, so they keep their proportion to the others if shown
        // again. For example, with a newly shown 0.25 column next to visible columns that already
        // sum to one, the total is 1.25 and 0.25 becomes 0.2.
        var maxWidths = columnRenderers.Where(r => r.Visible).Sum(r => r.RelativeWidth);
        if (maxWidths > 0)
        {
            foreach (var renderer in columnRenderers)
            {
                renderer.RelativeWidth /= maxWidths;
            }
        }
    }

    /// <summary>
    /// Gives every column, hidden or not, an equal share based on the number of visible columns.
    /// This only happens in auto mode.
    /// </summary>
    private void ResetColumnWidths()
    {
        if (!autoSizeColumns)
        {
            return;
        }

        var visibleRenderersCount = columnRenderers.Count(r => r.Visible);

        foreach (var renderer in columnRenderers)
        {
            renderer.RelativeWidth = 1d / visibleRenderersCount;
        }
    }

    /// <summary>
    /// In auto mode a column drag takes space from, or gives space to, the next visible column to
    /// the right. In fixed mode the dragged width is simply stored in pixels.
    /// </summary>
    private void WidthChanged(ScalperColumnRendererBase renderer, int width)
    {
        if (autoSizeColumns)
        {
            // The requested width is floored at 20 pixels, or at the column's current width when
            // that is already below 20.
            var currentWidth = Math.Min(minWidth, renderer.Rectangle.Width);
            width = Math.Max(width, currentWidth);

            // The new fraction of the total width. For example, 180 pixels at a width of 400 is
            // 0.45.
            var relativeWidth = (double)width / Bounds.Width;

            // The neighbour is the next visible column in list order. When the dragged column is
            // the last visible one, the drag is ignored, because the last column always takes the
            // remainder.
            var nextIndex = columnRenderers.IndexOf(renderer) + 1;
            var nextVisibleRenderer = columnRenderers
                .Skip(nextIndex)
                .FirstOrDefault(r => r.Visible);

            if (nextVisibleRenderer is null)
            {
                return;
            }

            // The neighbour keeps at least 20 pixels. For example, with both columns at 0.25 and a
            // width of 400, the cap is 0.25 + 0.25 - 0.05 = 0.45.
            var relativeOffset = 20d / Bounds.Width;

            var maxPossibleWidth = renderer.RelativeWidth + nextVisibleRenderer.RelativeWidth - relativeOffset;

            renderer.RelativeWidth = Math.Min(relativeWidth, maxPossibleWidth);
            // The neighbour gets whatever keeps the visible total at exactly one.
            nextVisibleRenderer.RelativeWidth = 1d - columnRenderers
                .Where(r => r.Visible && r != nextVisibleRenderer)
                .Sum(r => r.RelativeWidth);
        }
        else
        {
            // Fixed mode stores the width in pixels, floored at minWidth.
            renderer.RelativeWidth = Math.Max(width, minWidth);
        }

        // Both modes end with a layout pass so the new widths take effect.
        LayoutRenderers();
    }

    /// <summary>
    /// Draws the base bitmap first, then the position bar and center line on top of it, and the
    /// edit quantity overlay last.
    /// </summary>
    protected override void DrawBitmap(Graphics gr)
    {
        base.DrawBitmap(gr);

        positionInfoRenderer.Draw(gr);
        scalperCenteringRenderer.Draw(gr);

        if (InEditQuantityMode)
        {
            // The 150 by 70 box is centred horizontally, and its top is 25 pixels above the
            // vertical middle. For example, at 400 by 300 it sits at (125, 125). The fill uses
            // alpha 240, so the ladder shows faintly through it.
            var editRectangle = new Rectangle(Bounds.Width / 2 - 75, Bounds.Height / 2 - 25, 150, 70);
            gr.FillRectangle(new SolidBrush(Color.FromArgb(240, Application.Instance.Themes.SelectedTheme.SecondaryBackColor)), editRectangle);
            gr.DrawRectangle(new Pen(Application.Instance.Themes.SelectedTheme.AccentColor), editRectangle);

            gr.DrawString(loc._(strings.c_editQuantity_mode_text1, null, strings.c_scalperContext), GeneralSettings.MainTextFont, new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor), editRectangle.Left + 10, editRectangle.Top + 10);
        }
    }

    /// <summary>
    /// Takes one queued scroll position per call, moves the ladder's top tick there, recalculates
    /// the rows and the center price, and repaints. model and dataModel are the same queue owner.
    /// </summary>
    protected override void AnimateScrolling()
    {
        if (model.animationQueue.Count > 0)
        {
            dataModel.animationQueue.TryDequeue(out var newValue);
            dataModel.Tick_Top = newValue;
            model.RecalculateItems();
            if (ShowCenterLine)
            {
                scalperCenteringRenderer?.RecalculateCenterPrice();
            }
            RedrawBuffer();
        }
    }

    /// <summary>
    /// The position bar and center line get the theme change directly because they are not in
    /// Renderers.
    /// </summary>
    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        positionInfoRenderer?.ThemeChanged(true);
        scalperCenteringRenderer?.OnThemeChanged();
    }

    /// <summary>
    /// The position bar is recalculated before the base timer work runs.
    /// </summary>
    protected override void InstanceOnTimer1BackgrEvent()
    {
        positionInfoRenderer?.Recalculate();
        base.InstanceOnTimer1BackgrEvent();
    }

    /// <summary>
    /// A click inside the position bar is passed to it first, and the base still processes the same
    /// click afterwards.
    /// </summary>
    protected override void ProcessMouseDown(ScalperMouseNativeEventArgs e)
    {
        if (positionInfoRenderer != null && positionInfoRenderer.Visible && positionInfoRenderer.ControlBounds.Contains(e.Location))
        {
            positionInfoRenderer.ProcessMouseDown(e);
        }

        base.ProcessMouseDown(e);
    }

    protected override void ProcessMouseMove(ScalperMouseNativeEventArgs e)
    {
        base.ProcessMouseMove(e);
        // With the pointer over a buy or sell column the delay becomes int.MaxValue, and elsewhere
        // it is 5.
        autoScrollDelay = bestBidRenderer.Rectangle.Contains(e.Location) || bestAskRenderer.Rectangle.Contains(e.Location) ? int.MaxValue : 5;
    }

    /// <summary>
    /// The position bar is told about the mouse leaving before the base handles it.
    /// </summary>
    protected override void ProcessMouseLeave(EventArgs e)
    {
        positionInfoRenderer.ProcessMouseLeave(e);
        base.ProcessMouseLeave(e);
    }

    /// <summary>
    /// After the base resets the scale, the model recomputes its auto-centering value, and the
    /// center line follows when it is shown.
    /// </summary>
    public override void ResetScale()
    {
        base.ResetScale();
        ((DOMDataModelBase)model).CalculateAtoCentrValue();
        if (ShowCenterLine)
        {
            scalperCenteringRenderer.RecalculateCenterPrice();
        }
    }

    /// <summary>
    /// Bid-side prices come first, then ask-side prices. A null renderer is skipped.
    /// </summary>
    public ICollection<double> GetTradeObjectsPrices()
    {
        var prices = new List<double>();

        if (bestBidRenderer != null)
        {
            prices.AddRange(bestBidRenderer.GetTradeObjectsPrices());
        }

        if (bestAskRenderer != null)
        {
            prices.AddRange(bestAskRenderer.GetTradeObjectsPrices());
        }

        return prices;
    }

    /// <summary>
    /// Builds the settings list on top of the base list. Paired switches get opposite
    /// VisibilityMode values from their split flag, so the dialog shows only the switches for the
    /// active group.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            var list = base.Settings;

            // The position bar and center line settings are nested as groups. The setter unpacks
            // them by the same names.
            list.Add(new SettingItemGroup(strings.g_positionInfo, positionInfoRenderer.Settings, 0));
            list.Add(new SettingItemGroup(strings.g_bidAskParameters, scalperCenteringRenderer.Settings, 0));

            // The split flags are saved as plain booleans. The number after each value is passed
            // to every item constructor, and it differs between some items (15, 16, 17, 10).
            list.Add(new SettingItemBoolean(strings.g_splitSize, SplitSizeColumns, 15) { Text = loc._(strings.g_splitSizeText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_splitCount, SplitCountColumns, 15) { Text = loc._(strings.g_splitCountText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_splitMoney, SplitMoneyColumns, 15) { Text = loc._(strings.g_splitMoneyText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_cumulativeSize, SplitCumulativeSizeColumns, 15) { Text = loc._(strings.g_cumulativeSizeText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_cumulativeCount, SplitCumulativeCountColumns, 15) { Text = loc._(strings.g_cumulativeCountText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_cumulativeMoney, SplitCumulativeMoneyColumns, 15) { Text = loc._(strings.g_cumulativeMoneyText, null, strings.c_scalperContext) });

            list.Add(new SettingItemBoolean(strings.g_bookChangesSplit, SplitLiquidityChangesColumns, 15) { Text = loc._(strings.g_bookChangesSplitText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_bookChangesSplitNumbers, SplitLiquidityChangesNumbersColumns, 15) { Text = loc._(strings.g_bookChangesSplitNumbersText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_splitBuySell, SplitBuySellColumns, 16) { Text = loc._(strings.g_splitBuySellText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBoolean(strings.g_orderHint, ShowNewOrderTradingToolTip, 17) { Text = loc._(strings.g_orderHintText, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.lastTrade, ShowRecentLastTradeSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.bid, ShowRecentBidTradeSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.ask, ShowRecentAskTradeSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_imbalance, ShowImbalance, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), SeparatorGroup = imbalanceRenderer?.HighlightValueSeparator });
            // With the cumulative size split on, only the bid and ask switches are shown, and
            // otherwise only the combined one. The cumulative count, cumulative money and
            // liquidity change groups below follow the same rule.
            list.Add(new SettingItemBooleanSwitcher(strings.cum, ShowCumulativeSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeSizeColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.bidCum, ShowCumulativeBidSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeSizeColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.askCum, ShowCumulativeAskSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeSizeColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.cumCount, ShowCumulativeCount, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeCountColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.bidCumCount, ShowCumulativeBidCount, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeCountColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.askCumCount, ShowCumulativeAskCount, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeCountColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.cumMoney, ShowCumulativeMoney, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeMoneyColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.bidCumMoney, ShowCumulativeBidMoney, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeMoneyColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.askCumMoney, ShowCumulativeAskMoney, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCumulativeMoneyColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.bidBookChanges, ShowBidLiquidityChanges, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitLiquidityChangesColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.askBookChanges, ShowAskLiquidityChanges, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitLiquidityChangesColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.totalBookChanges, ShowLiquidityChanges, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitLiquidityChangesColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.bidBookChangesNumbers, ShowBidLiquidityChangesNumbers, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitLiquidityChangesNumbersColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.askBookChangesNumbers, ShowAskLiquidityChangesNumbers, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitLiquidityChangesNumbersColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.totalBookChangesNumbers, ShowLiquidityChangesNumbers, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitLiquidityChangesNumbersColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.g_comments, ShowComments, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_external_comments1, ShowExternalComments1, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_external_comments2, ShowExternalComments2, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_external_comments3, ShowExternalComments3, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_external_comments4, ShowExternalComments4, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_external_comments5, ShowExternalComments5, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showBidSize, ShowBidSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitSizeColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showAskSize, ShowAskSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitSizeColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showSize, ShowSize, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitSizeColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showCount, ShowCount, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCountColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showAskCount, ShowAskCount, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCountColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showBidCount, ShowBidCount, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitCountColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showMoney, ShowMoney, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitMoneyColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showAskMoney, ShowAskMoney, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitMoneyColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showBidMoney, ShowBidMoney, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitMoneyColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showPrice, ShowPrice, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showBuy, ShowBuy, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitBuySellColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showSell, ShowSell, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitBuySellColumns ? VisibilityMode.ForceShow : VisibilityMode.ForceHide });
            list.Add(new SettingItemBooleanSwitcher(strings.g_showBuySell, ShowBuySell, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext), VisibilityMode = SplitBuySellColumns ? VisibilityMode.ForceHide : VisibilityMode.ForceShow });
            list.Add(new SettingItemBooleanSwitcher(strings.pnl, ShowProfitLoss, 10) { Text = loc._(strings.g_enable, null, strings.c_scalperContext) });

            // In the Settings setter, AutoSizeColumns is applied first, before any visibility
            // setting.
            list.Add(new SettingItemBoolean(strings.g_autoFit, AutoSizeColumns, 10) { Text = loc._(strings.g_autoFitText, null, strings.c_scalperContext) });

            // Ties the adjust panel width item to the auto-fit item having the value false.
            var relation = new SettingItemRelationEnability(strings.g_autoFit, false);

            list.Add(new SettingItemBoolean(strings.g_adjust_panel_width, AdjustPanelWidth, 10) { Text = loc._(strings.g_adjust_panel_widthText, null, strings.c_scalperContext), Relation = relation });

            // The order type label strings are saved as editable text items. The setter writes
            // them back into the shared labels object.
            list.Add(new SettingItemString(strings.g_ordersTypes, orderTypeLabels.LimitOrder, 10) { Text = loc._(strings.g_limit_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_stop_order_popup_title, orderTypeLabels.StopOrder, 10) { Text = loc._(strings.g_stop_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_stop_popup_title, orderTypeLabels.StopLimit, 10) { Text = loc._(strings.g_stop_limit_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_sl, orderTypeLabels.SL, 10) { Text = loc._(strings.g_sl_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_tp, orderTypeLabels.TP, 10) { Text = loc._(strings.g_tp_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_qty, orderTypeLabels.Qty, 10) { Text = loc._(strings.g_qty_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_queue, orderTypeLabels.Queue, 10) { Text = loc._(strings.g_queue_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_points, orderTypeLabels.Points, 10) { Text = loc._(strings.g_points_orders_type, null, strings.c_scalperContext) });
            list.Add(new SettingItemString(strings.g_ticks, orderTypeLabels.Ticks, 10) { Text = loc._(strings.g_ticks_orders_type, null, strings.c_scalperContext) });

            return list;
        }
        // Each key is applied only when present, so missing keys leave the current value. The
        // order matters: auto-fit before any layout change, base settings before the column flags,
        // split flags before single-column visibility so that saved per-column choices are not
        // overwritten by a group reset.
        set
        {
            var settingsHolder = new SettingsHolder(value);
            SettingItem item;

            // The width mode is applied before any visibility change, so the following width
            // updates work in the restored mode.
            if (settingsHolder.TryGetValue(strings.g_autoFit, out item))
            {
                AutoSizeColumns = (bool)item.Value;
            }
            if (settingsHolder.TryGetValue(strings.g_adjust_panel_width, out item))
            {
                AdjustPanelWidth = (bool)item.Value;
            }
            if (settingsHolder.TryGetValue(strings.g_positionInfo, out item))
            {
                positionInfoRenderer.Settings = (IList<SettingItem>)item.Value;
            }
            // The base settings are applied after auto-fit, adjust panel width and position bar,
            // and before the center line and every column flag.
            base.Settings = value;

            if (settingsHolder.TryGetValue(strings.g_bidAskParameters, out item))
            {
                scalperCenteringRenderer.Settings = (IList<SettingItem>)item.Value;
            }

            // The split flags are restored first. Each one resets the visibility of its whole
            // group, and the Show entries further down then restore the saved per-column choices.
            if (settingsHolder.TryGetValue(strings.g_splitSize, out item))
            {
                SplitSizeColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_splitCount, out item))
            {
                SplitCountColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_splitMoney, out item))
            {
                SplitMoneyColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_cumulativeSize, out item))
            {
                SplitCumulativeSizeColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_cumulativeCount, out item))
            {
                SplitCumulativeCountColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_cumulativeMoney, out item))
            {
                SplitCumulativeMoneyColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_bookChangesSplit, out item))
            {
                SplitLiquidityChangesColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_bookChangesSplitNumbers, out item))
            {
                SplitLiquidityChangesNumbersColumns = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_splitBuySell, out item))
            {
                SplitBuySellColumns = (bool)item.Value;
            }

            // From here on the saved visibility of single columns is restored, overriding the
            // group defaults set by the split flags.
            if (settingsHolder.TryGetValue(strings.g_imbalance, out item))
            {
                ShowImbalance = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.cum, out item))
            {
                ShowCumulativeSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.bidCum, out item))
            {
                ShowCumulativeBidSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.askCum, out item))
            {
                ShowCumulativeAskSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.cumCount, out item))
            {
                ShowCumulativeCount = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.bidCumCount, out item))
            {
                ShowCumulativeBidCount = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.askCumCount, out item))
            {
                ShowCumulativeAskCount = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.cumMoney, out item))
            {
                ShowCumulativeMoney = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.bidCumMoney, out item))
            {
                ShowCumulativeBidMoney = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.askCumMoney, out item))
            {
                ShowCumulativeAskMoney = (bool)item.Value;
            }

            // The lastTrade, ask and bid keys refer to the recent trade size columns, not to order
            // entry.
            if (settingsHolder.TryGetValue(strings.lastTrade, out item))
            {
                ShowRecentLastTradeSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.ask, out item))
            {
                ShowRecentAskTradeSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.bid, out item))
            {
                ShowRecentBidTradeSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.bidBookChanges, out item))
            {
                ShowBidLiquidityChanges = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.askBookChanges, out item))
            {
                ShowAskLiquidityChanges = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.totalBookChanges, out item))
            {
                ShowLiquidityChanges = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.bidBookChangesNumbers, out item))
            {
                ShowBidLiquidityChangesNumbers = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.askBookChangesNumbers, out item))
            {
                ShowAskLiquidityChangesNumbers = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.totalBookChangesNumbers, out item))
            {
                ShowLiquidityChangesNumbers = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_comments, out item))
            {
                ShowComments = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_external_comments1, out item))
            {
                ShowExternalComments1 = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_external_comments2, out item))
            {
                ShowExternalComments2 = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_external_comments3, out item))
            {
                ShowExternalComments3 = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_external_comments4, out item))
            {
                ShowExternalComments4 = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_external_comments5, out item))
            {
                ShowExternalComments5 = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_orderHint, out item))
            {
                ShowNewOrderTradingToolTip = (bool)item.Value;
            }

            // The size, count, money, price and order entry visibility entries come last, after
            // all split flags have settled.
            if (settingsHolder.TryGetValue(strings.g_showBidSize, out item))
            {
                ShowBidSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showAskSize, out item))
            {
                ShowAskSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showSize, out item))
            {
                ShowSize = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showBidCount, out item))
            {
                ShowBidCount = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showAskCount, out item))
            {
                ShowAskCount = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showCount, out item))
            {
                ShowCount = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showBidMoney, out item))
            {
                ShowBidMoney = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showAskMoney, out item))
            {
                ShowAskMoney = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showMoney, out item))
            {
                ShowMoney = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showPrice, out item))
            {
                ShowPrice = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showBuy, out item))
            {
                ShowBuy = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showSell, out item))
            {
                ShowSell = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_showBuySell, out item))
            {
                ShowBuySell = (bool)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.pnl, out item))
            {
                ShowProfitLoss = (bool)item.Value;
            }

            // Label strings are cast directly from the stored values and written into the shared
            // labels object.
            if (settingsHolder.TryGetValue(strings.g_ordersTypes, out item))
            {
                orderTypeLabels.LimitOrder = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_stop_order_popup_title, out item))
            {
                orderTypeLabels.StopOrder = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_stop_popup_title, out item))
            {
                orderTypeLabels.StopLimit = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_sl, out item))
            {
                orderTypeLabels.SL = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_tp, out item))
            {
                orderTypeLabels.TP = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_qty, out item))
            {
                orderTypeLabels.Qty = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_queue, out item))
            {
                orderTypeLabels.Queue = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_points, out item))
            {
                orderTypeLabels.Points = (string)item.Value;
            }

            if (settingsHolder.TryGetValue(strings.g_ticks, out item))
            {
                orderTypeLabels.Ticks = (string)item.Value;
            }
        }
    }

    /// <summary>
    /// Limit is the default unless UseStopInsteadLimit is set, and holding exactly Shift flips the
    /// choice. For example, with the setting off and only Shift held, the stop type is returned.
    /// The result is null when RefreshOrderTypes found no matching type.
    /// </summary>
    public OrderType OrderType
    {
        get
        {
            var isStopOrder = GeneralSettings.UseStopInsteadLimit;

            // The equality check means Shift combined with another modifier does not flip the
            // choice.
            if (NativeControl.ModifierKeys == NativeModifierKeys.Shift)
                isStopOrder = !isStopOrder;

            return isStopOrder ? stopOrderType : limitOrderType;
        }
    }

    /// <summary>
    /// Order types are looked up only for a symbol in the Fine state, and otherwise both are
    /// cleared. Each lookup takes the first order type with the wanted behaviour on the symbol's
    /// connection.
    /// </summary>
    private void RefreshOrderTypes()
    {
        if (model.Symbol != null && model.Symbol.State == BusinessObjectState.Fine)
        {
            limitOrderType = Core.Instance.OrderTypes.FirstOrDefault(s => IsSupported(s));
            stopOrderType = Core.Instance.OrderTypes.FirstOrDefault(IsSupportedStop);
        }
        else
        {
            limitOrderType = null;
            stopOrderType = null;
        }
    }

    /// <summary>
    /// Calc mode recalculates every volume analysis column and the table, and skips any that do not
    /// exist yet.
    /// </summary>
    public void RequestRefreshVolumeAnalysisColumns()
    {
        volumeAnalysisRenderer?.Refresh(VolumeAnalysisRefreshMode.Calc);
        volumeAnalysisRenderer2?.Refresh(VolumeAnalysisRefreshMode.Calc);
        volumeAnalysisRenderer3?.Refresh(VolumeAnalysisRefreshMode.Calc);
        volumeAnalysisRenderer4?.Refresh(VolumeAnalysisRefreshMode.Calc);
        volumeAnalysisRenderer5?.Refresh(VolumeAnalysisRefreshMode.Calc);
        volumeAnalysisTableRenderer?.Refresh(VolumeAnalysisRefreshMode.Calc);
    }

    /// <summary>
    /// Same as RequestRefreshVolumeAnalysisColumns, but with Restore mode.
    /// </summary>
    public void RequestReloadhVolumeAnalysisColumns()
    {
        volumeAnalysisRenderer?.Refresh(VolumeAnalysisRefreshMode.Restore);
        volumeAnalysisRenderer2?.Refresh(VolumeAnalysisRefreshMode.Restore);
        volumeAnalysisRenderer3?.Refresh(VolumeAnalysisRefreshMode.Restore);
        volumeAnalysisRenderer4?.Refresh(VolumeAnalysisRefreshMode.Restore);
        volumeAnalysisRenderer5?.Refresh(VolumeAnalysisRefreshMode.Restore);
        volumeAnalysisTableRenderer?.Refresh(VolumeAnalysisRefreshMode.Restore);
    }

    /// <summary>
    /// Run when the custom tick size changes. The order renderers reload with fresh caches, volume
    /// analysis adapts to the new tick, visible external comments re-request data, and the center
    /// price is recalculated.
    /// </summary>
    private void ResetVWAP()
    {
        bestBidRenderer?.UpdateAccountSymbol();
        bestAskRenderer?.UpdateAccountSymbol();
        fullBookRenderer?.UpdateAccountSymbol();
        bestAskRenderer?.ClearCachesAndResetRequest();
        bestBidRenderer?.ClearCachesAndResetRequest();
        fullBookRenderer?.ClearCachesAndResetRequest();
        volumeAnalysisRenderer?.OnCustomTickSizeChanged();
        volumeAnalysisRenderer2?.OnCustomTickSizeChanged();
        volumeAnalysisRenderer3?.OnCustomTickSizeChanged();
        volumeAnalysisRenderer4?.OnCustomTickSizeChanged();
        volumeAnalysisRenderer5?.OnCustomTickSizeChanged();
        volumeAnalysisTableRenderer?.OnCustomTickSizeChanged();
        foreach (var visibleRenderer in visabilityAbleRenderers)
        {
            if (visibleRenderer.Visible)
            {
                visibleRenderer.RequestDataReset();
            }
        }

        scalperCenteringRenderer?.RecalculateCenterPrice();
    }

    /// <summary>
    /// No context menu is shown over the order entry columns, and elsewhere the base decides.
    /// </summary>
    protected override void ShowContextMenu(ScalperMouseNativeEventArgs e)
    {
        if (bestBidRenderer.Rectangle.Contains(e.Location)
            || bestAskRenderer.Rectangle.Contains(e.Location)
            || fullBookRenderer.Rectangle.Contains(e.Location))
        {
            return;
        }

        base.ShowContextMenu(e);
    }

    /// <summary>
    /// Only the visible price column provides a hover menu, and everywhere else the result is null.
    /// </summary>
    public IEnumerable<NativeMenuItem> GetHoverRendererContextMenu(ScalperMouseNativeEventArgs e)
    {
        if (priceRenderer.Visible && priceRenderer.Rectangle.Contains(e.Location))
        {
            return priceRenderer.GetContextMenu();
        }

        return null;
    }

    /// <summary>
    /// Passes the price to both side order renderers.
    /// </summary>
    public void Close(double price)
    {
        bestBidRenderer.Close(price);
        bestAskRenderer.Close(price);
    }

    /// <summary>
    /// A position matches only when its connection, its account id and its symbol all match the
    /// current account and symbol.
    /// </summary>
    private bool IsSupported(Position p)
    {
        return p.ConnectionId == model.Account.ConnectionId
               && p.Account.Id == model.Account.Id
               && model.Symbol.IsSameAs(p.Symbol);
    }

    /// <summary>
    /// Run when autocentering changes. It only raises the base class's needUpdateLevel2 flag.
    /// </summary>
    private void ResetLastPriceAutoscale()
    {
        needUpdateLevel2 = true;
    }

    /// <summary>
    /// These nine wrappers turn parameterless reset callbacks into reset calls for one kind of data
    /// and one side, so each liquidity renderer resets only its own slice of the shared cache.
    /// </summary>
    private void ResetLiquidityChangesBidAsk()
    {
        ResetLiquidityChanges(ScalperLiquidityChangesDataType.BidAsk);
    }

    private void ResetLiquidityChangesBid()
    {
        ResetLiquidityChanges(ScalperLiquidityChangesDataType.Bid);
    }

    private void ResetLiquidityChangesAsk()
    {
        ResetLiquidityChanges(ScalperLiquidityChangesDataType.Ask);
    }

    private void ResetLiquidityChangesNumberBidAsk()
    {
        ResetLiquidityNumberOfChanges(ScalperLiquidityChangesDataType.BidAsk);
    }

    private void ResetLiquidityChangesNumberBid()
    {
        ResetLiquidityNumberOfChanges(ScalperLiquidityChangesDataType.Bid);
    }

    private void ResetLiquidityChangesNumberAsk()
    {
        ResetLiquidityNumberOfChanges(ScalperLiquidityChangesDataType.Ask);
    }

    private void ResetLiquidityChangesCummulativeBidAsk()
    {
        ResetCummulativeLiquidityChanges(ScalperLiquidityChangesDataType.BidAsk);
    }

    private void ResetLiquidityChangesCummulativeBid()
    {
        ResetCummulativeLiquidityChanges(ScalperLiquidityChangesDataType.Bid);
    }

    private void ResetLiquidityChangesCummulativeAsk()
    {
        ResetCummulativeLiquidityChanges(ScalperLiquidityChangesDataType.Ask);
    }

    /// <summary>
    /// Limit and stop order types must belong to the current symbol's connection, so this needs a
    /// symbol to be set.
    /// </summary>
    private bool IsSupported(OrderType orderType)
    {
        return orderType.Behavior == OrderTypeBehavior.Limit
               && orderType.ConnectionId == model.Symbol.ConnectionId;
    }

    private bool IsSupportedStop(OrderType orderType)
    {
        return orderType.Behavior == OrderTypeBehavior.Stop
               && orderType.ConnectionId == model.Symbol.ConnectionId;
    }

    #endregion
}
